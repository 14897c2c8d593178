/*
 * Exercises the library's static helpers: encryption, path handling and path variables,
 * connection-file parsing, string utilities, command-line parsing, collections, exception traces
 * and filter strings. Each test feeds literal inputs and compares exact outputs. xUnit builds a
 * new instance for every test, so each test gets its own GUID-named temp folder, which Dispose
 * deletes with its contents. Asserts that depend on number formatting switch CurrentCulture and
 * restore it in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using FenroNor.PlantToolsCommon.Extensions;
using Xunit;

namespace FenroNor.PlantToolsCommon.Tests
{
    public class HelperTests : IDisposable
    {
        /// <summary>
        /// The folder is created in the field initializer, so file tests can write into it at once.
        /// The N format keeps the GUID free of dashes and braces.
        /// </summary>
        readonly string m_dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ptc-helpers-" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose()
        {
            Directory.Delete(m_dir, true);
        }

        [Fact]
        public void RsaRoundTripsAndWrapsFailures()
        {
            using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(1024))
            {
                // The public-only key XML encrypts and the full private XML decrypts. Decrypting
                // with the public-only key, or with text that is not base64, is expected to raise
                // ArgumentException in both cases.
                string encrypted = CryptoHelper.RSAEncrypt(rsa.ToXmlString(false), "serial-42");
                Assert.Equal("serial-42", CryptoHelper.RSADecrypt(rsa.ToXmlString(true), encrypted));
                Assert.Throws<ArgumentException>(() => CryptoHelper.RSADecrypt(rsa.ToXmlString(false), encrypted));
                Assert.Throws<ArgumentException>(() => CryptoHelper.RSADecrypt(rsa.ToXmlString(true), "no base64!"));
                Assert.Throws<ArgumentNullException>(() => CryptoHelper.RSAEncrypt(rsa.ToXmlString(false), ""));
            }
        }

        [Fact]
        public void SymmetricEncryptionRoundTripsFilesAndText()
        {
            // Key and IV are passed as base64 text; these ASCII strings give a 32-byte key and a
            // 16-byte IV.
            string key = Convert.ToBase64String(Encoding.ASCII.GetBytes("0123456789abcdef0123456789abcdef"));
            string iv = Convert.ToBase64String(Encoding.ASCII.GetBytes("fedcba9876543210"));
            string file = Path.Combine(m_dir, "data.bin");
            // SymEncrypt writes an object to the file, and the next assert checks that the URL
            // text does not appear in plain form. SymDecrypt needs the type to rebuild the object.
            CryptoHelper.SymEncrypt(file, new AppConfig { ServerURL = "http://localhost/" }, key, iv);
            Assert.DoesNotContain("localhost", File.ReadAllText(file));
            Assert.Equal("http://localhost/", ((AppConfig)CryptoHelper.SymDecrypt(file, typeof(AppConfig), key, iv)).ServerURL);

            string text = CryptoHelper.SymEncryptText("Grüße", key, iv);
            Assert.Equal("Grüße", CryptoHelper.SymDecryptText(text, key, iv));
            string otherKey = Convert.ToBase64String(Encoding.ASCII.GetBytes("abcdef0123456789abcdef0123456789"));
            // Decrypting with a different key must fail, but the test does not pin down which
            // exception type is thrown.
            Assert.ThrowsAny<Exception>(() => CryptoHelper.SymDecryptText(text, otherKey, iv));
        }

        [Fact]
        public void PathHelperComparesAndReplacesPathComponents()
        {
            // A UNC root is kept as its own "\\" component, and the trailing separator adds no
            // empty component.
            Assert.Equal(new[] { @"\\", "server", "share" }, PathHelper.GetPathComponents(@"\\server\share\"));
            // Slash direction and a trailing separator do not affect equality.
            Assert.True(PathHelper.ArePathsEqual(@"C:\a\b", "C:/a/b/"));
            Assert.True(PathHelper.CheckStartsWithPath(@"C:\a\b\c", @"C:\a"));
            // The check compares whole components, so a shorter path never starts with a longer
            // one.
            Assert.False(PathHelper.CheckStartsWithPath(@"C:\a", @"C:\a\b"));
            Assert.Equal(@"D:\new\b\c", PathHelper.ReplacePathFirstPart(@"C:\a\b\c", @"C:\a", @"D:\new"));
            // Any root can replace the prefix: a drive part swapped for a UNC root gives \\srv\b.
            Assert.Equal(@"\\srv\b", PathHelper.ReplacePathFirstPart(@"C:\a\b", @"C:\a", @"\\srv"));
            // The last two components are joined with a forward slash, whatever separator the
            // input used.
            Assert.Equal("b/c", PathHelper.GetLastTwoComponents(@"C:\a\b\c"));
            Assert.True(PathHelper.IsValidAbsolutePath(@"C:\Projects\P1"));
            Assert.False(PathHelper.IsValidAbsolutePath(@"Projects\P1"));
        }

        [Fact]
        public void PathHelperCreatesFoldersAndComparesAndCopiesFiles()
        {
            string src = Path.Combine(m_dir, "src", "deep");
            string dest = Path.Combine(m_dir, "dest");
            PathHelper.AssurePathExist(src);
            PathHelper.AssurePathExist(dest);
            File.WriteAllText(Path.Combine(src, "a.txt"), "one");
            File.WriteAllText(Path.Combine(dest, "b.txt"), "two");
            // Only a.txt is in src, so after the copy dest holds a copy of a.txt next to b.txt.
            PathHelper.CopyAllFilesFromTo(src, dest);

            // CompareFiles returns 1 for identical content ("one" and its copy), 0 for different
            // content and -1 when a file is missing.
            Assert.Equal(1, PathHelper.CompareFiles(Path.Combine(src, "a.txt"), Path.Combine(dest, "a.txt")));
            Assert.Equal(0, PathHelper.CompareFiles(Path.Combine(src, "a.txt"), Path.Combine(dest, "b.txt")));
            Assert.Equal(-1, PathHelper.CompareFiles(Path.Combine(src, "missing"), Path.Combine(dest, "b.txt")));
            File.WriteAllText(Path.Combine(m_dir, "file"), "");
            // An existing file at the target path is expected to raise PathHelperException rather
            // than count as an existing folder.
            Assert.Throws<PathHelperException>(() => PathHelper.AssurePathExist(Path.Combine(m_dir, "file")));
        }

        [Fact]
        public void PathVariablesSolveVariablesDatesAndCounter()
        {
            // R1 already exists, so the [C] counter is expected to resolve to R2, the next number
            // not in use.
            Directory.CreateDirectory(Path.Combine(m_dir, "Reports", "R1"));
            PathVariables variables = new PathVariables();
            variables.DefinePathVariable("Root");
            variables.SetVariableValue("Root", m_dir);
            variables.DefineVariable("Name");
            variables.SetVariableValue("Name", "R");

            string solved = variables.SolvePath(@"[Root]\Reports\[Name][C]", false, null);
            Assert.Equal("R2", PathHelper.GetLastComponent(solved));
            string dated = variables.SolvePath(@"[Root]\[D:YYYY-MM]", false, null);
            // The [D:...] mask uses upper-case YYYY for the year; the expected value is built with
            // .NET's lower-case yyyy for the same year-month text.
            Assert.Equal(DateTime.Now.ToString("yyyy-MM"), PathHelper.GetLastComponent(dated));
            File.WriteAllText(Path.Combine(m_dir, "Reports", "R2.pdf"), "");
            // With true and "pdf", the counter checks file names with that extension; R2.pdf
            // exists now, so the next free name is R3.pdf.
            Assert.Equal("R3.pdf", Path.GetFileName(variables.SolvePath(@"[Root]\Reports\[Name][C]", true, "pdf")));

            // Each call breaks one rule: no leading path variable, an undefined variable, a
            // malformed date mask, an unclosed bracket, and setting a variable that was never
            // defined.
            Assert.Throws<SyntaxException>(() => variables.SolvePath(@"Reports\[Name]", false, null));
            Assert.Throws<SyntaxException>(() => variables.SolvePath(@"[Root]\[Unknown]", false, null));
            Assert.Throws<SyntaxException>(() => variables.SolvePath(@"[Root]\[D:YYY]", false, null));
            Assert.Throws<SyntaxException>(() => variables.SolvePath(@"[Root]\[Name", false, null));
            Assert.Throws<SyntaxException>(() => variables.SetVariableValue("Unknown", "x"));
        }

        [Fact]
        public void UdlHelperReadsConnectionStringAndInitialCatalog()
        {
            string udl = Path.Combine(m_dir, "db.udl");
            // The file is written as UTF-16 with CRLF line ends. The expected string keeps the
            // trailing \r, so the parser is expected to split on \n only. ProcessVariables then
            // replaces [Project] with P1.
            File.WriteAllText(udl, "[oledb]\r\n; Everything after this line is an OLE DB initstring\r\nProvider=SQLOLEDB.1;Data Source=srv;Initial Catalog=[Project]\r\n", Encoding.Unicode);
            PathVariables variables = new PathVariables();
            variables.DefineVariable("Project");
            variables.SetVariableValue("Project", "P1");
            Assert.Equal("Provider=SQLOLEDB.1;Data Source=srv;Initial Catalog=P1\r", UdlHelper.ParseFile(udl, null).ProcessVariables(variables));

            string xml = Path.Combine(m_dir, "link.xml");
            File.WriteAllText(xml, "<DatabaseLink><Parameter><Name>Data Source</Name><Value>srv</Value></Parameter><Parameter><Name>Initial Catalog</Name><Value>PlantDb</Value></Parameter></DatabaseLink>");
            // The XML link file is searched for the Parameter named Initial Catalog. For the UDL
            // file the result is an empty string, not an exception.
            Assert.Equal("PlantDb", UdlHelper.GetInitialCatalog(xml));
            Assert.Equal("", UdlHelper.GetInitialCatalog(udl));
        }

        [Fact]
        public void StringUtilsSortNaturallyAndConvertSizes()
        {
            List<string> names = new List<string> { "P-10", "P-2", "2\" pipe", "1 1/2\" pipe" };
            // Numbers inside names compare by value, so P-2 comes before P-10, and 1 1/2" comes
            // before 2".
            names.Sort((a, b) => StringUtils.NaturalCompare(a, b));
            Assert.Equal(new[] { "1 1/2\" pipe", "2\" pipe", "P-2", "P-10" }, names);
            // The hyphen form 1-1/2" converts to 1.5, returned in the fixed 00000000.00000000
            // format.
            Assert.Equal((1.5).ToString("00000000.00000000"), StringUtils.InchToDecimal("1-1/2\""));
            // The result is the longest start shared by all three inputs: Pump-01, Pump-02 and
            // Pump-1 agree only up to "Pump-".
            Assert.Equal("Pump-", StringUtils.GetPrefix("Pump-01", "Pump-02", "Pump-1"));
            Assert.Equal("Tag", StringUtils.GetUndecoratedColumnName("Equipment.Tag"));
            Assert.Equal("Equipment", StringUtils.GetDecoration("Equipment.Tag"));
            // Braces and letter case do not affect the GUID comparison, while text that is not a
            // GUID gives false even when both sides match.
            Assert.True(StringUtils.AreGuidsEqual("{0F8FAD5B-D9CB-469F-A165-70867728950E}", "0f8fad5b-d9cb-469f-a165-70867728950e"));
            Assert.False(StringUtils.AreGuidsEqual("x", "x"));
            Assert.Equal("a;b", StringUtils.Concatenate(new StringCollection { "a", "b" }, ';'));
            Assert.True("Plant Tools".Contains("TOOLS", StringComparison.OrdinalIgnoreCase));
            // With true the mask is the standard "n2"; the false mask is checked under de-DE
            // below, where it gives group separators and two decimals.
            Assert.Equal("n2", StringUtils.GetNumberMaskString(true, 2));
            CultureInfo culture = CultureInfo.CurrentCulture;
            try
            {
                CultureInfo.CurrentCulture = new CultureInfo("de-DE");
                Assert.Equal("1.234,50", 1234.5.ToString(StringUtils.GetNumberMaskString(false, 2)));
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void CmdLineArgumentsParseDefinedArguments()
        {
            CmdLineArgumentsDefinition definition = new CmdLineArgumentsDefinition();
            // The two flags are set true for /project and false for /silent; the asserts below
            // expect /project to be required and to need a following value.
            definition.AddArgumentType("/project", true, true);
            definition.AddArgumentType("/silent", false, false);
            // Argument names are matched regardless of case, and the quotes around the value are
            // removed.
            CmdLineArguments args = new CmdLineArguments(definition, new[] { "/PROJECT", "\"C:\\P 1\"", "/silent" });
            Assert.Equal(@"C:\P 1", args.GetArgumentValue("/project"));
            Assert.True(args.IsArgumentPresent("/silent"));
            Assert.Null(args.GetArgumentValue("/other"));

            // Leaving out /project, giving it no value, or passing an undefined name each raise
            // CmdLineArgumentsException. An empty array raises ArgumentException instead.
            Assert.Throws<CmdLineArgumentsException>(() => new CmdLineArguments(definition, new[] { "/silent" }));
            Assert.Throws<CmdLineArgumentsException>(() => new CmdLineArguments(definition, new[] { "/project" }));
            Assert.Throws<CmdLineArgumentsException>(() => new CmdLineArguments(definition, new[] { "/project", "p", "/unknown" }));
            Assert.Throws<ArgumentException>(() => new CmdLineArguments(definition, new string[0]));
        }

        [Fact]
        public void CollectionsMergeAndGroupValues()
        {
            MultiValueDictionary<string, int> dict = new MultiValueDictionary<string, int>();
            dict.Add("a", 1);
            dict.Add("a", 2);
            Assert.True(dict.ContainsValue("a", 2));
            // Removing the last value of a key removes the key too. GetValues then gives an empty
            // collection with true and null with false.
            dict.Remove("a", 1);
            dict.Remove("a", 2);
            Assert.False(dict.ContainsKey("a"));
            Assert.Empty(dict.GetValues("a", true));
            Assert.Null(dict.GetValues("a", false));
            Assert.Throws<ArgumentNullException>(() => dict.Add(null, 1));

            // Without an explicit separator the items are joined with "#".
            Assert.Equal("x#y", new List<string> { "x", "y" }.MergeItems());
            Assert.Equal("1, 2", new List<int> { 1, 2 }.MergeItems(", "));
        }

        [Fact]
        public void ExceptionHelpersCollectMessagesAndTrace()
        {
            Exception ex = new Exception("a", new Exception("b", new Exception("c")));
            // The depth argument of 2 limits output to "a" and "b", and the trace built with depth
            // 2 likewise leaves out the third exception.
            Assert.Equal("a | b", ExceptionTraceHelper.GetExceptionMessages(ex, " | ", 2));
            string trace = new ExceptionTraceHelper(ex, 2).ToString();
            Assert.Contains("Message: b", trace);
            Assert.DoesNotContain("Message: c", trace);
            // Nest(101) builds a chain 101 exceptions deep; the default trace is expected to stop
            // early and add the depth-limit note.
            Assert.Contains("Maximum depth reached", new ExceptionTraceHelper(Nest(101)).ToString());
        }

        [Fact]
        public void FilterUtilsBuildDataViewAndDevExpressFilters()
        {
            // A string comparison wraps the column in IsNull(...,'') and doubles the single quote
            // in O'Neil; false negates the whole test with NOT.
            Assert.Equal("NOT (IsNull([Tag],'')='O''Neil')", FilterUtils.CreateFilterFromValue(typeof(string), "Tag", "O'Neil", false));
            Assert.Equal("([Size] IS NULL)", FilterUtils.CreateFilterFromValue(typeof(int), "Size", DBNull.Value, true));
            // The second builder negates with <> and checks an empty string with IsNullOrEmpty,
            // unlike the first builder's NOT and IsNull forms.
            Assert.Equal("([Size]<>4)", FilterUtils.CreateFilterFromValueForDevExpress(typeof(int), "Size", 4, false));
            Assert.Equal("(IsNullOrEmpty([Tag]))", FilterUtils.CreateFilterFromValueForDevExpress(typeof(string), "Tag", "", true));
            // A null Size is replaced with int.MinValue, so null rows never satisfy "> 3".
            Assert.Equal("(IsNull(Size, " + int.MinValue + ") > 3)", FilterUtils.CreateFilterFromUserInput(typeof(int), "Size", "> 3"));
            Assert.Equal("(a) OR (b)", FilterUtils.CombineFilters("a", "b", "OR"));
            Assert.Equal("([Date] IS NULL)", FilterUtils.CreateFilterFromValue(typeof(DateTime), "Date", DBNull.Value, true));
            CultureInfo culture = CultureInfo.CurrentCulture;
            try
            {
                CultureInfo.CurrentCulture = new CultureInfo("de-DE");
                // Even under de-DE the double is written with a dot. With true, a non-null check
                // is added before the equality test.
                Assert.Equal("(([Length] IS NOT NULL) AND ([Length]=1.5))", FilterUtils.CreateFilterFromValue(typeof(double), "Length", 1.5, true));
                Assert.Equal("([Length]<>1.5)", FilterUtils.CreateFilterFromValueForDevExpress(typeof(double), "Length", 1.5, false));
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
            // With a null first filter, CombineFilters returns the second one alone, without
            // parentheses.
            Assert.Equal("b", FilterUtils.CombineFilters(null, "b"));
        }

        static Exception Nest(int depth)
        {
            // e0 is the innermost exception; each loop step wraps the previous one, so for depth
            // 101 the outermost is e100.
            Exception ex = new Exception("e0");
            for (int i = 1; i < depth; i++)
                ex = new Exception("e" + i, ex);
            return ex;
        }
    }
}
