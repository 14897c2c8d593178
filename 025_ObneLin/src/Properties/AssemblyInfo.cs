using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ObneLin.Tests")]
