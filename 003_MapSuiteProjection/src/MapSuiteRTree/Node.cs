/*
 * Works with R-tree pages stored in an RTreeFile. A Node wraps a DataPage, and CreateBytype turns
 * it into a Leaf at level 1 or a Child at higher levels; sub-nodes are loaded on demand from the
 * child page number held in each record. The queries (Contains, Contained, Overlaps and
 * nearest-neighbour search) recurse from a node down to its leaves and append each matching
 * record's Data, as an int, to the caller's ArrayList. Insertion descends by least enlargement to
 * a leaf, splits full pages with a quadratic split, rewrites parent entry rectangles on the way
 * back up, and builds a new root at page 1 when the root splits. Deletion finds the leaf holding
 * an equal point or rectangle, removes that record and writes the page out through Flush.
 */
using System;
using System.Collections;
using MapSuiteProjection;

namespace MapSuiteRTree
{
	internal class Node
	{
		/// <summary>
		/// The page this node reads and writes; split and root helpers also reach into other nodes'
		/// m_Page directly.
		/// </summary>
		protected DataPage m_Page;
		/// <summary>
		/// Position of the record last reached by GetFirstRecord/GetNextRecord: reset to 0 by
		/// GetFirstRecord and incremented by each GetNextRecord.
		/// </summary>
		protected int m_Cursor;
		/// <summary>
		/// Builds a typed node for a page: level 1 gives a Leaf, any other level a Child, and the
		/// new typed page reuses the same file, page number and file type as dtPage.
		/// </summary>
		internal static Node CreateBytype(DataPage dtPage)
		{
			Node ret;
			ushort level = dtPage.GetLevel();
			if (level == 1)
			{
				LeafPage pl = new LeafPage(
					  dtPage.GetRTreeFile()
					, dtPage.PageNo
					, dtPage.GetFileType());
				ret = new Leaf(pl);
			}
			else
			{
				ChildPage pc = new ChildPage(
					  dtPage.GetRTreeFile()
					, dtPage.PageNo
					, dtPage.GetFileType());
				ret = new Child(pc);
			}
			return ret;
		}
		internal Node(DataPage page)
		{
			m_Page    = page;
			m_Cursor  = 0;
		}
		internal Gist_Ext_Id GetFileType()
		{
			Gist_Ext_Id ret = m_Page.GetFileType();
			return ret;
		}
		#region
		/// <summary>
		/// Walks every record to check that the page cursor reaches end of file, then recurses into
		/// each sub-node; the result is false if any non-null sub-node fails its check.
		/// </summary>
		internal bool Check()
		{
			bool ret = true;
			int  size = this.GetRecordCount();
			if (size > 0)
			{
				for (Record r = this.GetFirstRecord(); r != null; r = this.GetNextRecord())
				{
				}
				if (!this.IsEof())
				{
					ret = false;
				}
			}
			// Sub-nodes are checked only when this node's own walk succeeded; a record whose child
			// page number is 0 gives a null sub-node, which is skipped.
			if (ret)
			{
				for (int i = 0; i < size; i++)
				{
					Node n = this.GetSubNode(i);
					if (n != null)
						ret &= n.Check();
				}
			}
			return ret;
		}
		#endregion
		
		/// <summary>
		/// Reads the child page number from record index, opens a fresh DataPage on it and lets
		/// CreateBytype pick Leaf or Child. A child number of 0 yields null, as does an index below
		/// 0 or above the record count.
		/// </summary>
		public Node GetSubNode(int index)
		{
			int cnt = this.GetRecordCount();
			if (index < 0 || index > cnt)
				return null;
			uint child = m_Page.GetRecord(index).GetChild();
			if (child == 0)
				return null;
			RTreeFile PF  = m_Page.GetRTreeFile();
			Gist_Ext_Id ft = m_Page.GetFileType();
			DataPage dp  = new DataPage(PF, child, ft);
			Node sub   = Node.CreateBytype(dp);
			return sub;
		}
		internal ushort GetLevel()
		{
			ushort ret = m_Page.GetLevel();
			return ret;
		}
		internal void SetLevel(ushort level)
		{
			m_Page.SetLevel(level);
		}
		public uint GetPageNo()
		{
			uint ret = m_Page.PageNo;
			return ret;
		}
		internal void SetPageNo(uint pageNo)
		{
			m_Page.SetPageNo(pageNo);
		}
		internal Record GetFirstRecord()
		{
			Record ret = m_Page.GetFirstRecord();
			m_Cursor = 0;
			return ret;
		}
		internal Record GetNextRecord()
		{
			Record ret = m_Page.GetNextRecord();
			m_Cursor++;
			return ret;
		}
		internal bool IsEof()
		{
			bool ret = m_Page.IsEof();
			return ret;
		}
		public int GetRecordCount()
		{
			int ret = m_Page.GetRecordCount();
			return ret;
		}
		/// <summary>
		/// Counts leaf records only: a leaf returns its own count, and an internal node sums the
		/// totals of its non-null sub-nodes. For example, a root over two leaves holding 3 and 5
		/// records returns 8.
		/// </summary>
		internal int GetTotalRecordCount()
		{
			int ret = 0;
			int cnt = this.GetRecordCount();
			if (this.IsLeaf())
			{
				ret = this.GetRecordCount();
				return ret;
			}
			for (int i = 0; i < cnt; i++)
			{
				Node sub =  this.GetSubNode(i);
				if (sub != null)
					ret += sub.GetTotalRecordCount();
			}
			return ret;
		}
		internal RECTANGLE_D GetMBB()
		{
			RECTANGLE_D ret = m_Page.GetMBB();
			return ret;
		}
		#region
		/// <summary>
		/// These three tests compare the MBB of the whole page, not a single record's rectangle,
		/// with rt.
		/// </summary>
		internal bool IsContains(RECTANGLE_D rt)
		{
			bool ret = false;

			ret = this.GetMBB().IsContains(rt);
			return ret;
		}
		internal bool IsContained(RECTANGLE_D rt)
		{
			bool ret = false;

			ret = this.GetMBB().IsContained(rt);
			return ret;
		}
		internal bool IsOverlaps(RECTANGLE_D rt)
		{
			bool ret = false;

			ret = this.GetMBB().IsOverlaps(rt);
			return ret;
		}
		#endregion
		
		/// <summary>
		/// Internal-node version: it recurses into every sub-node and sums their counts, so ids are
		/// appended only by the Leaf override.
		/// </summary>
		internal virtual int GetAllRecordsIDSetInThisNode(ref ArrayList al)
		{
			int cnt = 0;
			int recCnt = this.GetRecordCount();
			for (int i = 0; i < recCnt; i++)
			{
				Node n = this.GetSubNode(i);
				cnt += n.GetAllRecordsIDSetInThisNode(ref al);
			}

			return cnt;
		}
		#region
 
		
		/// <summary>
		/// Starts a k-nearest search from nRoot, where nMax is the number of results wanted. The
		/// returned list holds the Data values, as ints, of the nearest records in order of
		/// increasing minimum distance to p.
		/// </summary>
		internal ArrayList GetNearest(POINT p, Node nRoot, int nMax)
		{
			/*
			NodeStack is an ordered stack of node elements, ordered by mindist, 
			simillar to the active branch list 
			*/
			/*
			CandidateStack is an ordered list of record elements
			consisting of a mindist and a record offset
			*/
			ArrayList nodeStack      = new ArrayList();
			ArrayList resultStack    = new ArrayList();
			ArrayList candidateStack = new ArrayList();
			GetNearest(nRoot, p, Double.PositiveInfinity, nMax, ref nodeStack,
				ref candidateStack, ref resultStack);
			return resultStack;
		}
		/// <summary>
		/// Best-first descent. A leaf adds its records to the sorted candidate list, then moves
		/// into the results every candidate no farther than nearest, which is the smallest MINDIST
		/// still waiting on the node stack. An internal node pushes its children, then pops and
		/// searches the closest node until the stack is empty or nMax results are found. The stacks
		/// are shared by the whole recursion, so candidates left over from one leaf compete with
		/// those from later leaves.
		/// </summary>
		private void GetNearest(Node node, POINT p, double nearest, int nMax,
			ref ArrayList nodeStack, ref ArrayList candidateStack, ref ArrayList resultStack)
		{
			if (node.IsLeaf())
			{
				AddToCandidateStack(node, p, ref candidateStack);
				/*Add all items from candidate stack
                    that are closer than the nearest, that are remaining
                    until enough items from the candidatestack to fill resultstack
                    till candidatestack is empty */
				AddCandidatesToResultStack(ref candidateStack, ref resultStack, nMax, nearest);
				return;
			}
			/* With the node stack contain all children, order them by mindist
            from low to high, we add this to the node stack, which is also order
            by mindist */
			AddNodeToNodeStack(ref nodeStack, node, p);
			while (nodeStack.Count > 0 && resultStack.Count < nMax)
			{
				NodeElement ne = (NodeElement)nodeStack[0];
				nodeStack.RemoveAt(0);
				// Once no node remains, nothing unseen can be closer, so every candidate
				// qualifies; otherwise a candidate must be no farther than the next node's
				// MINDIST. For example, with the next node at 4.0, a candidate at 3.5 is moved to
				// the results but one at 4.2 waits.
				if (nodeStack.Count == 0)
				{
					nearest = Double.PositiveInfinity;
				}
				else
				{
					nearest = ((NodeElement)nodeStack[0]).MINDIST;
				}
				GetNearest(ne.NODE, p, nearest, nMax, ref nodeStack, ref candidateStack,
					ref resultStack);
			}
		}
		/// <summary>
		/// Appends each child with its MINDIST to p, then re-sorts the whole stack so that children
		/// of different parents share one ascending order.
		/// </summary>
		private void AddNodeToNodeStack(ref ArrayList nodeStack, Node node, POINT p)
		{
			for (int i = 0; i < node.GetRecordCount(); i++)
			{
				Node child = node.GetSubNode(i);
				nodeStack.Add(new NodeElement(
					  child.GetMBB().GetMinDist(p)
					, child));
			}
			nodeStack.Sort();
		}
		/// <summary>
		/// Takes candidates from the front, the smallest MINDIST, while there is room; the first
		/// one farther than nearest stops the loop, because every candidate after it is at least as
		/// far.
		/// </summary>
		private void AddCandidatesToResultStack(ref ArrayList candidateStack, ref ArrayList resultStack,
			int nMax, double nearest)
		{
			while (candidateStack.Count > 0 && resultStack.Count < nMax)
			{
				if (!(((RecordElement)candidateStack[0]).MINDIST <= nearest))
					break;
				// The record's Data is cast to int, the same form the region queries append.
				resultStack.Add((int)((RecordElement)candidateStack[0]).RECORD.Data);
				candidateStack.RemoveAt(0);
			}
		}
		/// <summary>
		/// Each record's rectangle distance to p is its sort key, so after sorting, index 0 is the
		/// closest candidate.
		/// </summary>
		private void AddToCandidateStack(Node node, POINT p, ref ArrayList candidateStack)
		{
			int cntRecords = node.GetRecordCount();
			for (int i = 0; i < cntRecords; i++)
			{
				Record rec = node.GetRecord(i);
				RECTANGLE_D r = rec.GetRectangle();
				candidateStack.Add(new RecordElement(r.GetMinDist(p), rec));
			}
			candidateStack.Sort();
		}
		#endregion
		
		/// <summary>
		/// Internal-node containment search: it follows only entries whose rectangle contains rt,
		/// and the Leaf override does the per-record test.
		/// </summary>
		internal virtual int Contains(RECTANGLE_D rt, ref ArrayList al)
		{
			int cnt = 0;
			int recnt = this.GetRecordCount();
			for (int i = 0; i < recnt; i++)
			{
				Record r = this.GetRecord(i);
				if (r.GetRectangle().IsContains(rt))
				{
					Node n = this.GetSubNode(i);
					cnt += n.Contains(rt, ref al);
				}
			}

			return cnt;
		}
		/// <summary>
		/// When this node's MBB lies inside rt, every record below it qualifies, so ids are
		/// gathered without further tests; otherwise only entries that contain or overlap rt are
		/// followed.
		/// </summary>
		internal virtual int Contained(RECTANGLE_D rt, ref ArrayList al)
		{
			int cnt  = 0;
			int reCnt = this.GetRecordCount();
			if (this.IsContained(rt))
			{
				cnt = GetAllRecordsIDSetInThisNode(ref al);
				return cnt;
			}
			for (int i = 0; i < reCnt; i++)
			{
				Record r = this.GetRecord(i);
				RECTANGLE_D rect = r.GetRectangle();
				if (rect.IsContains(rt) || rect.IsOverlaps(rt))
				{
					Node n = this.GetSubNode(i);
					cnt += n.Contained(rt, ref al);
				}
			}

			return cnt;
		}
		/// <summary>
		/// Prunes the whole subtree when this node's MBB misses rt, and, like Contained, takes
		/// every record below it when the MBB lies inside rt.
		/// </summary>
		internal virtual int Overlaps(RECTANGLE_D rt, ref ArrayList al)
		{
			int cnt = 0;
			if (!this.IsOverlaps(rt))
			{
				return cnt;
			}
			if (this.IsContained(rt))
			{
				cnt = GetAllRecordsIDSetInThisNode(ref al);
				return cnt;
			}

			int reCnt = this.GetRecordCount();
			for (int i = 0; i < reCnt; i++)
			{
				Record r = this.GetRecord(i);
				RECTANGLE_D rect = r.GetRectangle();
				if (rect.IsContains(rt) || rect.IsOverlaps(rt))
				{
					Node n = this.GetSubNode(i);
					cnt += n.Overlaps(rt, ref al);
				}
			}

			return cnt;
		}
		internal string Dump()
		{
			string ret = m_Page.Dump();
			
			return ret;			
		}
		public Record GetRecord(int idx)
		{
			return m_Page.GetRecord(idx);
		}

		#region
		/// <summary>
		/// The root is identified only by page number 1; SplitRoot relies on this by moving the old
		/// root's contents elsewhere and writing the new root at page 1.
		/// </summary>
		public bool IsRoot()
		{
			bool ret = false;
			
			uint pageNo = this.GetPageNo();
			if (pageNo == 1)
			{
				ret = true;
			}

			return ret;
		}
		/// <summary>
		/// Levels count upward from the leaves at 1, so the root that SplitRoot creates sits one
		/// level above the halves it splits.
		/// </summary>
		public bool IsLeaf()
		{
			bool ret = false;
			
			int lvl = GetLevel();
			if (lvl == 1)
			{
				ret = true;
			}

			return ret;
		}
		internal bool IsChild()
		{
			return (!IsLeaf());
		}
		#endregion
		#region
		/// <summary>
		/// Splits the rectangles into two groups and returns two lists of indices into rectList. m
		/// is the minimum group size, round(maximum records × RTree.m_FillFactor) but at least 2;
		/// with a maximum of 10 and a fill factor of 0.4, m = 4. The seeds start the groups, and
		/// when the unassigned count equals what one group still needs to reach m, all the rest go
		/// to that group. Otherwise PickNext places one rectangle at a time while mbr1 and mbr2
		/// track each group's bounding box.
		/// </summary>
		internal ArrayList[] QuadraticSplit(ArrayList rectList)
		{
			ArrayList spRectList = new ArrayList();
			int ii;
			for ( ii = 0; ii < rectList.Count; ii++) 
			{
				spRectList.Add(ii);
			}
			int count = rectList.Count;
			int m = (int)Math.Round(m_Page.GetMaxRecordCount() * RTree.m_FillFactor);
			if (m < 2)
			{
				m = 2;
			}
			RECTANGLE_D[] rectArr = new RECTANGLE_D[count];
			rectList.CopyTo(rectArr);
			int[] idxArr = this.PickSeeds(rectArr);
			ArrayList leftRectList = new ArrayList();
			ArrayList rightRectList = new ArrayList();
			leftRectList.Add(idxArr[0]);
			rightRectList.Add(idxArr[1]);
			// spRectList holds boxed ints, so Remove matches by value, not by position.
			spRectList.Remove(idxArr[0]);
			spRectList.Remove(idxArr[1]);
			RECTANGLE_D mbr1 = rectArr[idxArr[0]];
			RECTANGLE_D mbr2 = rectArr[idxArr[1]];
			while (spRectList.Count > 0)
			{
				if (m - leftRectList.Count == spRectList.Count)
				{
					AddRest(ref spRectList, ref leftRectList);
				}
				else
				{
					if (m - rightRectList.Count == spRectList.Count)
					{
						AddRest(ref spRectList, ref rightRectList);
					}
					else
					{
						PickNext(rectArr, ref spRectList, ref leftRectList, ref rightRectList, 
							ref mbr1, ref mbr2);
					}
				}
			}
			ArrayList[] leftAndRightList = new ArrayList[2]; 
			leftAndRightList[0] = leftRectList;
			leftAndRightList[1] = rightRectList;
			return leftAndRightList;	
		}

		/// <summary>
		/// Chooses the unassigned rectangle whose enlargement cost differs most between the two
		/// groups and adds it to the group it enlarges less. Ties go to the group with the smaller
		/// area, then to the group with fewer entries, then to the left group. For example, growth
		/// of 2 for left and 10 for right gives a difference of 8 and sends the rectangle left.
		/// </summary>
		internal void PickNext(RECTANGLE_D[] rectArr, ref ArrayList spRectList, ref ArrayList leftRectList,
			ref ArrayList rightRectList, ref RECTANGLE_D mbr1, ref RECTANGLE_D mbr2)
		{
			double greatest = System.Double.MinValue; 
			double leftDiff = 0;
			double rightDiff = 0;
			double nltemp = 0;
			double nrtemp = 0;
			int nIdx = -1;
			int rectCnt = spRectList.Count;
			for (int i = 0; i < rectCnt; i++)
			{
				int rectIdx = (int)(spRectList[i]);
				RECTANGLE_D newMBR1 = mbr1.GetUnionMbb(rectArr[rectIdx]);
				leftDiff = newMBR1.GetArea() - mbr1.GetArea();
				rightDiff = mbr2.GetUnionMbb(rectArr[rectIdx]).GetArea() - mbr2.GetArea();
				if (Math.Abs(leftDiff - rightDiff) > greatest)
				{
					greatest = Math.Abs(leftDiff - rightDiff);
					nltemp = leftDiff;
					nrtemp = rightDiff;
					nIdx = rectIdx;
				}
			}
			if (nltemp < nrtemp)
			{
				leftRectList.Add(nIdx);
				spRectList.Remove(nIdx);
				mbr1 = mbr1.GetUnionMbb(rectArr[nIdx]);
			}
			else if (nrtemp < nltemp)
				{
					rightRectList.Add(nIdx);
					spRectList.Remove(nIdx);
					mbr2 = mbr2.GetUnionMbb(rectArr[nIdx]);
				}
				else if (mbr1.GetArea() < mbr2.GetArea())
					{
						leftRectList.Add(nIdx);
						spRectList.Remove(nIdx);
						mbr1 = mbr1.GetUnionMbb(rectArr[nIdx]);
					}
					else if (mbr2.GetArea() < mbr1.GetArea())
						{
							rightRectList.Add(nIdx);
							spRectList.Remove(nIdx);
							mbr2 = mbr2.GetUnionMbb(rectArr[nIdx]);
						}
						else if (leftRectList.Count < rightRectList.Count)
							{
								leftRectList.Add(nIdx);
								spRectList.Remove(nIdx);
								mbr1 = mbr1.GetUnionMbb(rectArr[nIdx]);
							}
							else if (rightRectList.Count < leftRectList.Count)
								{
									rightRectList.Add(nIdx);
									spRectList.Remove(nIdx);
									mbr2 = mbr2.GetUnionMbb(rectArr[nIdx]);
								}
								else
								{
									leftRectList.Add(nIdx);
									spRectList.Remove(nIdx);
									mbr1 = mbr1.GetUnionMbb(rectArr[nIdx]);
								}		
		}

		internal void AddRest(ref ArrayList spRectList, ref ArrayList rectList)
		{
			for (int i = 0; i < spRectList.Count; i++) 
			{
				int newIdx = (int)(spRectList[i]);
				rectList.Add(newIdx);
				spRectList.Remove(newIdx);
			}
		}
		/// <summary>
		/// Picks the pair that wastes the most area, union area minus both areas, over every pair
		/// i&lt;j. For example, unit squares (0,0)-(1,1) and (2,2)-(3,3) have a union area of 9,
		/// giving 9 − 1 − 1 = 7. With fewer than two rectangles, both indices stay 0.
		/// </summary>
		internal int[] PickSeeds(RECTANGLE_D[] rtArr)
		{
			int count = rtArr.Length;
			int[] idxArr = new int[2]; 
			idxArr[0] = 0;
			idxArr[1] = 0;
			double ineffeciency = double.MinValue;		
			for (int i = 0; i < count; i++)
			{
				GetLargestD(i, rtArr, ref idxArr, ref ineffeciency);
			}
			return idxArr;
		}

		private void GetLargestD(int i, RECTANGLE_D[] rtArr, ref int[] idxArr, ref double inefficiency)
		{
			int c = rtArr.Length;
			for (int j = i+1; j < c; j++)
			{
				RECTANGLE_D u = rtArr[i].GetUnionMbb(rtArr[j]);
				double nTemp = u.GetArea() - rtArr[i].GetArea() - rtArr[j].GetArea();
				if (nTemp > inefficiency)
				{
					idxArr[0] = i;
					idxArr[1] = j;
					inefficiency = nTemp;
				}
			}
		}

		/// <summary>
		/// Refreshes the parent entry for sub-node index after an insert below it. After a split
		/// the child's box may have shrunk, so the entry always takes its MBB; otherwise the entry
		/// is written only when it no longer contains the child's MBB.
		/// </summary>
		internal void AdjustTree(Node n, int index, bool bSplitted)
		{
			Node sub = n.GetSubNode(index);
			Entry ent = (Entry)(n.GetRecord(index));
			if (bSplitted)
			{
				ent.Rectangle_D = sub.GetMBB();
				this.UpdateEntry(n, ent, index);
			}
			else
			{
				RECTANGLE_D rt1 = ent.GetRectangle();
				RECTANGLE_D rt2 = sub.GetMBB();
				if (!rt1.IsContains(rt2))
				{
					ent.Rectangle_D = sub.GetMBB();
					UpdateEntry(n, ent, index);
				}
			}
		}
		/// <summary>
		/// Writes the entry into n's page and flushes only if the update succeeded; the result is
		/// false if either step fails.
		/// </summary>
		internal bool UpdateEntry(Node n, Entry ent, int index)
		{
			bool ret = false;

			ret = n.m_Page.UpdateEntry(ent, index);

			ret = ret == true ? n.m_Page.Flush() : ret;
			return ret;
		}
		/// <summary>
		/// Returns the index of the entry needing the least area growth to cover rt, measured on
		/// the union of rt with the entry's box; ties go to the entry with the smaller area. For
		/// example, entry (0,0)-(2,2) and rt (1,1)-(3,3) give the union (0,0)-(3,3), area 9, so the
		/// growth is 9 − 4 = 5. With no records the result is 0.
		/// </summary>
		internal int FindLeastEnlargement(RECTANGLE_D rt)
		{
			double leastEnlargement = Double.MaxValue;
			int nIdx = 0;
			int c = GetRecordCount();
			for (int i = 0; i < c; i++)
			{
				Entry ent = (Entry)GetRecord(i);
				double area = ent.Rectangle_D.GetArea();	
				double minX = Math.Min(rt.Lb.X, ent.GetMinX());
				double minY = Math.Min(rt.Lb.Y, ent.GetMinY());
				double maxX = Math.Max(rt.Rt.X, ent.GetMaxX());
				double maxY = Math.Max(rt.Rt.Y, ent.GetMaxY());
				RECTANGLE_D newMBR = new RECTANGLE_D(minX, minY, maxX, maxY);
				double	nTemp = newMBR.GetArea() - area;
				if (nTemp < leastEnlargement)
				{
					leastEnlargement = nTemp;
					nIdx = i;
				}
				else if (nTemp == leastEnlargement)
				{
					Entry e = (Entry)GetRecord(nIdx);
					RECTANGLE_D eRt = e.GetRectangle();
					if (area < eRt.GetArea())								
						nIdx = i;
				}
			}

			return nIdx;
		}
		/// <summary>
		/// Internal-node insert. It descends to the least-enlargement child, lets that child insert
		/// and possibly split, and then fixes this node's entry for it. The first split node keeps
		/// the child's page number, so the existing entry still points to it; a new entry for the
		/// second node is added here and may split this node in turn, reporting through nodelist.
		/// </summary>
		internal virtual bool InsertRecord(Record rec, ref Node[] nodelist)
		{
			Node[] spNodeList = new Node[0];
			RECTANGLE_D rt = rec.GetRectangle();
			int idx = this.FindLeastEnlargement(rt);
			Node n = this.GetSubNode(idx);
			bool ret = n.InsertRecord(rec, ref spNodeList);	
			bool bSplitted = false;
			if (spNodeList.Length == 2)
			{
				bSplitted = true;
			}
			this.AdjustTree(this, idx, bSplitted);
			if (bSplitted)
			{
				// The first record serves as a template: its header child and rectangle are
				// replaced by those of the second split node before it is inserted.
				Entry spRec = (Entry)(this.GetFirstRecord());
				RECORD_HEADER rh = spRec.RecordHeader;
				rh.child = spNodeList[1].GetPageNo();
				spRec.RecordHeader = rh;
				spRec.Rectangle_D = spNodeList[1].GetMBB();
				ret = InsertRecordInThisNode(spRec, ref nodelist);
			}
			return ret;
		}
		/// <summary>
		/// Inserts into this page when it holds fewer than the maximum records, flushing only after
		/// a successful insert. A full page is split into nodeList instead, and if this is the root
		/// page the two halves are placed under a new root.
		/// </summary>
		internal bool InsertRecordInThisNode(Record rec, ref Node[] nodeList)
		{
			bool ret = true;
			int maxRec = m_Page.GetMaxRecordCount();
			int curRec = this.GetRecordCount();
			if (curRec < maxRec)
			{
				//insert into this node and return;
				ret = m_Page.InsertRecord(rec);
				ret = ret == true ? m_Page.Flush() : ret;			
			}
			else
			{
				ret = SplitNode(rec, out nodeList);
				if (this.IsRoot())
				{
					ret = (ret==true)?this.SplitRoot(nodeList):ret;
				}
			}
			return ret;
		}
		/// <summary>
		/// Redistributes this node's records plus insertRec (count + 1) into the two empty nodes
		/// given. Group 0 is written under this node's own page number, so parent references stay
		/// valid; group 1 goes to a page from GetFreePageNo, and both keep this node's level. The
		/// result is false if any insert or flush fails, though every step still runs.
		/// </summary>
		internal bool SplitNodeByType(Record insertRec, Node[] nodeListIn, out Node[] nodeListOut)
		{
			nodeListOut = new Node[0];
			bool ret = true;
			int recCnt = GetRecordCount();
			int c = recCnt + 1;
			Record[] recList = new Record[c];
			ArrayList rectList = new ArrayList();
			RECTANGLE_D[] rtList = new RECTANGLE_D[c];
			int i;
			for (i=0;i<recCnt;i++)
			{
				recList[i] = GetRecord(i);
				rtList[i] = recList[i].GetRectangle();
				rectList.Add(rtList[i]);	
			}
			recList[recCnt] = insertRec;
			rtList[recCnt] = insertRec.GetRectangle();
			RECTANGLE_D rt = insertRec.GetRectangle();
			rectList.Add(rt);
			ArrayList[] groups = this.QuadraticSplit(rectList);
			uint spPageNo = GetPageNo();
			ushort spLevel = GetLevel();
			nodeListIn[0].SetPageNo(spPageNo);
			nodeListIn[0].SetLevel(spLevel);
			for (i=0;i<groups[0].Count;i++)
			{
				int idx = (int)groups[0][i];
				bool sp = nodeListIn[0].m_Page.InsertRecord(recList[idx]);
				ret &= sp;
			}
			
			bool flushSpResult = nodeListIn[0].m_Page.Flush();
			ret &= flushSpResult;
			uint freePageNo = GetFreePageNo();
			nodeListIn[1].SetPageNo(freePageNo);
			nodeListIn[1].SetLevel(spLevel);
			for (i=0;i<groups[1].Count;i++)
			{
				int idx = (int)groups[1][i];
				bool sp = nodeListIn[1].m_Page.InsertRecord(recList[idx]);
				ret &= sp;
			}
			
			bool flushBwResult = nodeListIn[1].m_Page.Flush();
			nodeListOut = nodeListIn;

			ret &= flushBwResult;
			
			return ret;	
		}
		private uint GetFreePageNo()
		{
			uint ret = m_Page.GetFreePageNo();
			return ret;
		}
		/// <summary>
		/// The base version does not split; Leaf and Child override it to supply empty nodes of
		/// their own page type.
		/// </summary>
		internal virtual bool SplitNode(Record rec, out Node[] nodeList)
		{
			nodeList = null;
			return false;
		}
		/// <summary>
		/// The first half occupies page 1, the root page, so it is moved to a free page first. A
		/// new Child page at page 1, one level higher, then gets two entries pointing to the halves
		/// with their MBBs. rh.child is read after the move, so it names the new page, and the
		/// header's key length depends on the file type.
		/// </summary>
		internal bool SplitRoot(Node[] a)
		{
			bool ret=false;
			Node csp = a[0];
			Node nsp = a[1];
			MoveNodeToLast(csp);
			RTreeFile rf = m_Page.GetRTreeFile();
			Gist_Ext_Id lt = m_Page.GetFileType();
			ChildPage ce = new ChildPage(rf, lt);
			ce.SetPageNo(1);
			ushort lvl = (ushort)(csp.GetLevel() + 1);
			ce.SetLevel(lvl);
			Child ct = new Child(ce);
			RECORD_HEADER rh;
			if (lt == Gist_Ext_Id.ext_btree)
			{
				rh.klen = 16;
			}
			else
			{
				rh.klen = 32;
			}
			rh.elen = 0;
			rh.child = csp.m_Page.PageNo;
			RECTANGLE_D rt1 = csp.m_Page.GetMBB();
			RECTANGLE_D rt2 = nsp.m_Page.GetMBB();
			Entry rec1 = new Entry(rh, rt1);
			rh.child = nsp.m_Page.PageNo;
			Entry rec2 = new Entry(rh, rt2);
			ret = ct.m_Page.InsertRecord(rec1);
			ret = ret == true ?ct.m_Page.InsertRecord(rec2) : ret;

			ret = ret == true ? ct.m_Page.Flush() : ret;
			return ret;
		}
		/// <summary>
		/// Gives node a free page number and writes its contents there.
		/// </summary>
		internal void MoveNodeToLast(Node node)
		{
			uint pg = m_Page.GetFreePageNo();
			node.SetPageNo(pg);
			node.m_Page.Flush();
		}
		#endregion
		
		/// <summary>
		/// Finds the first leaf record equal to delRec and removes it; returns false when no match
		/// is found.
		/// </summary>
		internal bool Delete(Record delRec)
		{
			bool ret = false;
			int idx = -1;
			Leaf spLeaf = null;
			ret = FindLeaf(delRec, ref idx, out spLeaf);
			if (ret)
			{
				spLeaf.DeleteRecord(idx);
			}
			return ret;
		}
		/// <summary>
		/// Searches sub-nodes in order and stops at the first success. For ext_btree files the
		/// records are points, so a sub-node is entered when its MBB contains the point; for other
		/// types it is entered when its MBB contains the record's rectangle.
		/// </summary>
		internal virtual bool FindLeaf(Record rec, ref int idx, out Leaf leafToDel)
		{
			bool ret = false;
			leafToDel = null;
			
			int cnt = GetRecordCount();
			Gist_Ext_Id lt = GetFileType();
			for (int i = 0; i < cnt; i++)
			{
				Node n = GetSubNode(i);
				if (n != null)
				{
					if (lt == Gist_Ext_Id.ext_btree)
					{
						ret = this.FindPointRecordLeaf(rec, ref idx, out leafToDel, n);
					}
					else
					{
						ret = this.FindRectRecordLeaf(rec, ref idx, out leafToDel, n);
					}
					if (ret)
						break;
				}
			}

			return ret;
		}

		private bool FindPointRecordLeaf(Record rec, ref int idx, out Leaf leafToDel, Node subNode)
		{
			bool ret = false;
			leafToDel = null;
			RECTANGLE_D nodeRt = subNode.GetMBB();
			POINT pt = rec.GetPoint();
			if (nodeRt.IsContains(pt))
			{
				ret = subNode.FindLeaf(rec, ref idx, out leafToDel);
			}

			return ret;
		}
		private bool FindRectRecordLeaf(Record rec, ref int idx, out Leaf leafToDel, Node subNode)
		{
			bool ret = false;
			leafToDel = null;

			RECTANGLE_D rt = rec.GetRectangle();
			if (subNode.IsContains(rt))			
			{
				ret = subNode.FindLeaf(rec, ref idx, out leafToDel);
			}			
			return ret;
		}
		
		/// <summary>
		/// Removes record idx and flushes the page at once.
		/// </summary>
		internal void DeleteRecord(int idx)
		{
			m_Page.DeleteRecord(idx);
			m_Page.Flush();
		}
	
	}

	internal class Leaf : Node
	{
		public Leaf(LeafPage page) : base(page)
		{
		}

		/// <summary>
		/// Appends each record's Data as an int and returns the page's record count.
		/// </summary>
		internal override int GetAllRecordsIDSetInThisNode(ref ArrayList al)
		{
			int ret = 0;
			int recordCount = GetRecordCount();
			for (Record r = GetFirstRecord(); r != null; r = GetNextRecord())
			{
				uint data = r.Data; 
				al.Add((int)data);
			}
			ret = recordCount;
			
			return ret;
		}
		
		/// <summary>
		/// The Leaf versions of the queries test each record's own rectangle, append the matching
		/// Data values and return how many were appended.
		/// </summary>
		internal override int Contains(RECTANGLE_D rt, ref ArrayList al)
		{
			
			int num = 0;
			for (Record rec = GetFirstRecord(); rec != null; rec = GetNextRecord())
			{
				if (rec.IsContains(rt))
				{
					num++;

					uint data = rec.Data;
					al.Add((int)data);
				}
			}
			
			return num;
		}
		internal override int Contained(RECTANGLE_D rt, ref ArrayList al)
		{
			int num = 0;
			for (Record rec = GetFirstRecord(); rec != null; rec = GetNextRecord())
			{
				if (rec.IsContained(rt))
				{
					num++;
					
					uint data = rec.Data;
					al.Add((int)data);
				}
			}
			
			return num;
		}
		internal override int Overlaps(RECTANGLE_D rt, ref ArrayList al)
		{
			int num = 0;
			for (Record rec = GetFirstRecord(); rec != null; rec = GetNextRecord())
			{
				if (rec.IsOverlaps(rt))
				{
					num++;
					
					uint data = rec.Data;
					al.Add((int)data);
				}
			}
			
			return num;
		}
		
		/// <summary>
		/// A leaf stores the record itself; on overflow, nodeList receives the two split leaves.
		/// </summary>
		internal override bool InsertRecord(Record rec, ref Node[] nodeList)
		{
			bool ret = false;
			ret = InsertRecordInThisNode(rec, ref nodeList);

			return ret;
		}

		/// <summary>
		/// Supplies two new leaf pages, in the same file and of the same type, as the split
		/// targets.
		/// </summary>
		internal override bool SplitNode(Record insertRec, out Node[] nodeList)
		{
			nodeList = new Node[0];
			bool ret = false;
			RTreeFile rf = m_Page.GetRTreeFile();
			Gist_Ext_Id lt = m_Page.GetFileType();
			LeafPage cp1 = new LeafPage(rf, lt);
			Leaf s1 = new Leaf(cp1);
			LeafPage cp2 = new LeafPage(rf, lt);
			Leaf s2 = new Leaf(cp2);
			Leaf[] nodeListTemp = new Leaf[2] {s1, s2};
			
			ret = SplitNodeByType(insertRec, nodeListTemp, out nodeList);

			return ret;

		}
		/// <summary>
		/// Compares each record with delRec for exact equality, as a point in ext_btree files and
		/// as a rectangle otherwise, and returns the first match's index together with this leaf.
		/// </summary>
		internal override bool FindLeaf(Record delRec, ref int idx, out Leaf leafToDel)
		{
			bool ret = false;
			leafToDel = null;			
			int cnt = GetRecordCount();			
			for (int i = 0; i < cnt; i++)
			{
				Record r = GetRecord(i);
				Gist_Ext_Id lt = GetFileType();
				if (lt == Gist_Ext_Id.ext_btree)
				{
					POINT rtTemp = r.GetPoint();
					POINT rt = delRec.GetPoint();
					if (rtTemp.IsEquals(rt))
					{
						idx = i;
						ret = true;
						leafToDel = this;
						return ret;
					}
				}
				else
				{
					RECTANGLE_D rtTemp = r.GetRectangle();
					RECTANGLE_D rt = delRec.GetRectangle();
					if (rtTemp.IsEquals(rt))
					{
						idx = i;
						leafToDel = this;
						ret = true;
						return ret;
					}
				}
			}

			return ret;
		}
		
	}

	internal class Child : Node
	{
		public Child(ChildPage page) : base(page)
		{
		}
		/// <summary>
		/// Works like Leaf.SplitNode but with internal pages, so both halves keep holding child
		/// entries.
		/// </summary>
		internal override bool SplitNode(Record insertRec, out Node[] nodeList)
		{
			bool ret = false;
			RTreeFile rf = m_Page.GetRTreeFile();
			Gist_Ext_Id lt = m_Page.GetFileType();
			ChildPage cp1 = new ChildPage(rf, lt);			
			Child s1 = new Child(cp1);
			ChildPage cp2 = new ChildPage(rf, lt);			
			Child s2 = new Child(cp2);
			Child[] nodeListTemp = new Child[2] {s1, s2};
			
			ret = SplitNodeByType(insertRec, nodeListTemp, out nodeList);	
			return ret;
		}
	}

	/// <summary>
	/// Node-stack item for the nearest search; CompareTo orders by MINDIST, so ArrayList.Sort puts
	/// the closest node first. Comparing with anything other than a NodeElement throws
	/// InvalidCastException.
	/// </summary>
	internal class NodeElement : IComparable
	{
		public double MINDIST;
		public Node NODE;
		public NodeElement(double minDist, Node node) 
		{
			MINDIST = minDist;
			NODE = node;
		}
		public int CompareTo(object rhs)
		{
			NodeElement other = (NodeElement)rhs;
			return MINDIST.CompareTo(other.MINDIST);
		}
	}

	/// <summary>
	/// Candidate item in the nearest search, pairing a record with its minimum distance to the
	/// query point; like NodeElement, it sorts in ascending MINDIST order.
	/// </summary>
	public class RecordElement : IComparable
	{
		public double MINDIST;
		public Record RECORD;
		public RecordElement(double minDist, Record record)
		{
			MINDIST = minDist;
			RECORD = record;
		}
		public int CompareTo(object rhs)
		{
			RecordElement other = (RecordElement)rhs;
			return MINDIST.CompareTo(other.MINDIST);  
		}
	}
}
