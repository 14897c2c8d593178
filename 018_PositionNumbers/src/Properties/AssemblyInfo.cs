using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("PositionNumbers.Tests")]
