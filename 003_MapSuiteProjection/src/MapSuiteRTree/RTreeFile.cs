using System;
using System.IO;
using MapSuiteCommon;

namespace MapSuiteRTree
{
	/// <summary>
	/// RTreeFile is the main class of the R-tree spatial index library. Users can use this class to create, 
	/// open, close an R-tree spatial index file. 
	/// </summary>
	public class RTreeFile
	{
		#region Private fields
		/// <summary>
		/// These names are written into the header by InitFileHeader, one for each of the two
		/// extension ids. Any other id leaves extName unset.
		/// </summary>
		private const string	POINT_TYPE	= "rt_point_ext\0";
		private const string	RECT_TYPE	= "rt_rect_ext\0";
		/// <summary>
		/// Open rejects any file whose header does not carry exactly this string. Changing it makes
		/// files created earlier unreadable.
		/// </summary>
		private const string	MAGICSTR	= "Gist data file\0";

		private const string	ERR_FILE_NULL			= "File name can not be null!";
		private const string	ERR_FILE_NOTEXIST		= "File don't exist";
		private const string	ERR_FILETYPE			= "This file is not index file!";
		
		/// <summary>
		/// File header
		/// </summary>
		private	HeaderPage		m_HeaderPage;
        
		/// <summary>
		/// File stream
		/// </summary>
		private Stream			m_FileStream;
        
		/// <summary>
		/// This is only filled when Open is called with bisLoadOnTheFly true. It holds a full copy
		/// of the file taken at that moment.
		/// </summary>
		private MemoryStream	m_memoryStream;
		/// <summary>
		/// If the file has been opened
		/// </summary>
		private	bool			m_bIsOpen;
		/// <summary>
		/// If the file is readonly
		/// </summary>
        private	bool			m_bIsReadOnly;
		/// <summary>
		/// Indicate that if the file is an in-memory copy of the index file data.
		/// </summary>
		internal bool			IsLoadOnTheFly;
		/// <summary>
		/// Page size 
		/// </summary>
		private int				m_PageSize;
		#endregion

		/// <summary>
		/// Constructor
		/// </summary>
		public RTreeFile()
		{
			this.m_bIsOpen			= false;
			this.m_bIsReadOnly		= false;
			this.m_PageSize			= 0;
		}

		/// <summary>
		/// Get the file page size.
		/// </summary>		
		public int PageSize
		{
			get
			{
				return this.m_PageSize;
			}
			set
			{
				// This only affects Create, since InitFileHeader uses it when it is nonzero and
				// otherwise 8192. Open overwrites it with the page size stored in the header.
				this.m_PageSize = value;
			}
		}

		/// <summary>
		/// Gets the MemoryStream containing the index file data.
		/// </summary>
		internal MemoryStream MemoryStreamFromFile
		{
			get
			{
				return this.m_memoryStream;
			}
		}

		#region operations on index file 
		/// <summary>
		/// Create a rtree file.
		/// </summary>
		/// <param name="fileName"></param>
		/// <param name="extId"></param>
		/// <returns></returns>
		public bool Create( string fileName , Gist_Ext_Id extId )
		{
			bool bRet = true;
			if(fileName == null)  
			{
				throw new Exception( RTreeFile.ERR_FILE_NULL );
			}
			// File.Create truncates an existing file of the same name.
			this.m_FileStream = File.Create( fileName );
			//Init the file header
			this.InitFileHeader( extId );
			// This must be set before WriteFileHeader, which returns false and writes nothing
			// while the file is not marked open.
			this.m_bIsOpen = true;
			this.WriteFileHeader();
			//Make an empty leaf node
			LeafPage leafPage = new LeafPage( this , 1, extId );
			leafPage.InitForEmptyPage();
			leafPage.Flush();
			//Close and reopen the file at the last opportunity
			if(bRet)
			{    
				// Reopening read-write leaves this instance open, with the header read back from
				// disk. bRet is always true here.
				this.Close();
				this.Open( fileName, false );
			}
			return bRet;
		}

        /// <summary>
        /// Init the file header page.
        /// </summary>
		/// <param name="extId"></param>
		private void InitFileHeader( Gist_Ext_Id extId )
		{
			if(this.m_PageSize == 0)
				this.m_PageSize = 8192;

			this.m_HeaderPage = new HeaderPage( this , 0 , extId );
			FILE_HEADER	fileHdr = new FILE_HEADER();
			fileHdr.magicStr		= RTreeFile.MAGICSTR;
			fileHdr.extId			= (uint)extId;
			fileHdr.freeList			= 0;
			fileHdr.pageSize			= (uint)this.m_PageSize;

			if((extId== Gist_Ext_Id.rt_point_ext_id))
				fileHdr.extName		= RTreeFile.POINT_TYPE;

			if(extId==Gist_Ext_Id.rt_rect_ext_id)
				fileHdr.extName		= RTreeFile.RECT_TYPE;

			this.m_HeaderPage.FileHeader = fileHdr;
		}
        
		/// <summary>
		/// Open a rtree file use an absolute path name
		/// </summary>
		/// <param name="fileName"></param>
		/// <param name="isReadOnly"></param>
		/// <returns></returns>
		public bool Open( string fileName, bool isReadOnly )
		{
			bool bRet = true;
			if(fileName == null)  
			{
				throw new Exception( RTreeFile.ERR_FILE_NULL );
			}
			// Calling this a second time returns true without opening anything, even for a
			// different file name.
			if(this.m_bIsOpen)
				return bRet;
			if(isReadOnly)
			{
				this.m_FileStream	= FileIO.OpenStream( fileName, FileMode.Open, FileAccess.Read );
			}
			else
			{
				this.m_FileStream	= FileIO.OpenStream( fileName, FileMode.Open, FileAccess.ReadWrite );
			}
			// This is set before ReadFileHeader because that method returns false on a closed
			// file.
			this.m_bIsOpen		= true;
			this.m_HeaderPage	= new HeaderPage( this );
			try
			{
				bRet = this.ReadFileHeader();
				//If thire is a file , but it's not an index file, throw an exception
				if(this.m_HeaderPage.FileHeader.magicStr != RTreeFile.MAGICSTR)
				{
					throw new Exception( RTreeFile.ERR_FILETYPE );
				}
			}
			catch
			{
				this.m_FileStream.Close();
				this.m_bIsOpen = false;
				throw;
			}
			if(bRet)
			{
				// A stored page size of 0 falls back to the same 8192 default that Create uses.
				if(this.m_HeaderPage.FileHeader.pageSize != 0)
					this.m_PageSize		= (int)this.m_HeaderPage.FileHeader.pageSize;
				else
					this.m_PageSize		= 8192;
			}
			this.m_bIsReadOnly	= isReadOnly;
			return bRet;
		}

		/// <summary>
		/// Open a rtree file use an absolute path name
		/// </summary>
		/// <param name="fileName"></param>
		/// <param name="isReadOnly"></param>
		/// <param name="bisLoadOnTheFly">If load the index file into memory</param>
		/// <returns></returns>
		public bool Open( string fileName , bool isReadOnly , bool bisLoadOnTheFly )
		{
			// Exceptions from this call, such as a null name or a non-index file, are not caught.
			// Only a failure while copying into memory returns false.
			bool bRet = this.Open( fileName, isReadOnly );
			try
			{
				if( bRet )
				{
					if(bisLoadOnTheFly)
					{
						this.IsLoadOnTheFly	= bisLoadOnTheFly;
						this.m_memoryStream	= this.GetMemoryStream();
					}
				}
				return bRet;
			}
			catch
			{
				bRet = false;
				return bRet;
			}
		}

		/// <summary>
		/// Close a rtree file.
		/// </summary>
		/// <returns></returns>
		public bool Close()
		{
			bool bRet = true;
			// This returns false if the file was never opened or is already closed. Flush runs
			// before the stream is closed.
			if(this.m_FileStream == null)
			{
				bRet = false;
                return bRet;
			}
            if(!this.m_bIsOpen)
			{
				bRet = false;
                return bRet;
			}
			//Flush all data to disk
			this.Flush();
			//close the file
			this.m_FileStream.Close();
			this.m_bIsOpen = false;
            return bRet;
		}

		/// <summary>
		/// Flush data to disk.
		/// </summary>
		/// <returns></returns>
		public bool Flush()
		{
			bool bRet = true;
			// A read-only or closed file returns false and is not flushed.
			if(!this.m_bIsOpen || this.IsReadOnly())
			{
				bRet = false;
                return bRet;
			}
			this.m_FileStream.Flush();
			return bRet;
		}

		/// <summary>
		/// Check if the file has been opened.
		/// </summary>
		/// <returns></returns>
		public bool IsOpened()
		{
			return this.m_bIsOpen;
		}

		/// <summary>
		/// Check if the file was opened readonly.
		/// </summary>
		/// <returns></returns>
		public bool IsReadOnly()
		{
			return this.m_bIsReadOnly;
		}

		/// <summary>
		/// Read file header. Load the file header page and init the header properties.
		/// </summary>
		/// <returns></returns>
		public bool ReadFileHeader()
		{
			bool bRet = true;
			if(!this.m_bIsOpen)
				return false;
			bRet = this.m_HeaderPage.Read();
			return bRet;
		}

		/// <summary>
		/// Write file header.
		/// </summary>
		/// <returns></returns>
		public bool WriteFileHeader()
		{
			bool bRet = true;
			if(!this.m_bIsOpen)
				return false;
			if(this.m_bIsReadOnly)
				return false;
			bRet = this.m_HeaderPage.Write();
			return bRet;
		}
		#endregion operations on index file

		#region operations on data
		/// <summary>
		/// Get the file stream.
		/// </summary>
		/// <returns></returns>
		public Stream GetFileStream()
		{
			return this.m_FileStream;
		}

		/// <summary>
		/// Gets the index file data as a MemoryStream.
		/// </summary>
		/// <returns></returns>
		internal MemoryStream GetMemoryStream()
		{			
			try
			{
				// The whole file is copied, so its length must fit in an int. The seek moves the
				// position of the shared file stream to the start.
				int size = (int)this.m_FileStream.Length;
				byte[] buf = new byte[size];
				this.m_FileStream.Seek( 0 , SeekOrigin.Begin );
				this.m_FileStream.Read( buf , 0 , size );
				MemoryStream memStream = new MemoryStream( buf );
				return memStream;
			}
			catch
			{
				throw;
			}
		}

		/// <summary>
		/// Get the file's type.(point or rect).
		/// </summary>
		/// <returns></returns>
		public Gist_Ext_Id GetFileType()
		{
			Gist_Ext_Id extId = Gist_Ext_Id.rt_point_ext_id;
			// Only 0 means point. Any other stored id is reported as rect.
			if(this.m_HeaderPage.FileHeader.extId == 0)
				extId = Gist_Ext_Id.rt_point_ext_id;
			else
				extId = Gist_Ext_Id.rt_rect_ext_id;
			return extId;
		}

		/// <summary>
		/// Reads and returns the root node page of the index tree.
		/// </summary>
		/// <returns></returns>
		internal DataPage GetRootNodePage()
		{
			if( !this.m_bIsOpen )
				return null;
			DataPage pdp;		
			int pageCount		= this.GetPageCount();
			// Two pages means the header plus a single root, so the root is a leaf. With more
			// pages, page 1 is an inner node.
			if( pageCount == 2 )// only contains one page(root);
			{
				pdp = new LeafPage( this , 1, this.GetFileType() );
			}
			else
			{
				pdp = new ChildPage( this , 1, this.GetFileType() );
			}
			return pdp;
		}

		///<summary>
        /// Return the total pages of this index file.
		///</summary>
		internal int GetPageCount()
		{
			// Integer division discards a trailing partial page, for example 20000 / 8192 = 2.
			// PageSize must be nonzero, which Create and Open ensure.
			int pageCnt = (int)this.m_FileStream.Length / this.m_PageSize;
			return pageCnt;
		}
		#endregion operations on data
	}
}
