using System.Runtime.CompilerServices;

// The tests build index files with RTreeFile and Node, the same code that reads them.
[assembly: InternalsVisibleTo("MapSuiteProjection.Tests")]
