using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("SplitMEPElements.Tests")]
