using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Transitions.Tests")]
