using System.Runtime.CompilerServices;

// The tests drive the licensed commands behind their licence check (internal Run).
[assembly: InternalsVisibleTo("SOLNENIA.Tests")]
