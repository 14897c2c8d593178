using System.Runtime.CompilerServices;

// The tests drive the commands behind their licence check (Run).
[assembly: InternalsVisibleTo("MivaRia.Tests")]
