using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("TorraRia.Tests")]
