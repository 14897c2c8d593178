/*
 * Expands a path template whose segments may hold bracketed names, such as C:\Out\[Name]\log[C],
 * into a concrete path. PathVariables splits the template on backslashes into PathComponent
 * objects, and PreSolve parses each one into literal and variable parts. VariablesManager stores
 * user variables and answers the built-in date (D:), time (T:) and counter (C) names, and one
 * CounterManager is shared by all of them. Variables must be defined and given values before
 * SolvePath, which validates rooting and path-variable placement, then rebuilds the path and
 * raises the counter while the result already exists if the last segment uses [C].
 */
using System;
using System.Collections.Generic;
using System.IO;
using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Stores a user-defined variable. m_value stays null when the variable was created through the
    /// typed DefineVariable overload and has not been set yet.
    /// </summary>
    class Variable
    {
        public string m_name;
        public string m_value;
        public VariableType m_type;
    }

    /// <summary>
    /// One piece of a path segment. m_name is either literal text or, when m_isVariable is set, the
    /// name found between square brackets, with the brackets removed.
    /// </summary>
    class PathComponentPart
    {
        public string m_name;
        public bool m_isVariable;
    }

    public class PathVariables
    {
        VariablesManager m_variablesManager;
        /// <summary>
        /// Checked only against the directory part of the result. ':' and '\' are absent because
        /// drive letters and separators are legitimate there.
        /// </summary>
        private readonly char[] m_invalidPathChars = { '*', '?', '"', '<', '>', '|' };
        /// <summary>
        /// The single counter handed to the VariablesManager and to every PathComponent, so
        /// Increase here changes what [C] yields on the next Solve. SolvePath raises it but never
        /// sets it back, so it keeps its value across calls.
        /// </summary>
        CounterManager m_counter = new CounterManager();

        List<PathComponent> m_components = new List<PathComponent>();

        public PathVariables()
        {
            m_variablesManager = new VariablesManager(m_counter);
        }

        public void DefineVariable(string variableName)
        {
            m_variablesManager.DefineVariable(variableName);
        }

        public void DefinePathVariable(string variableName)
        {
            m_variablesManager.DefineVariable(variableName, VariableType.PathVariable);
        }

        public void SetVariableValue(string variableName, string variableValue)
        {
            m_variablesManager.SetVariableValue(variableName, variableValue);
        }

        /// <summary>
        /// Returns the expanded path. A directory result gets a trailing backslash; a file result
        /// gets '.' plus fileExtension appended when an extension is given. Syntax problems raise
        /// SyntaxException, and a missing file raises SystemException as noted below.
        /// </summary>
        public string SolvePath(string variablePath, bool isFile, string fileExtension)
        {
            m_components.Clear();

            // Forward slashes become backslashes, so templates may use either separator before the
            // split.
            variablePath = variablePath.Replace('/', '\\');

            if (string.IsNullOrEmpty(variablePath))
            {
                throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_MissingFileName);
            }

            if (isFile)
            {
                if (variablePath.EndsWith("\\"))
                {
                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_MissingFileName);
                }
            }

            bool isNetworkPath = false;
            // Recorded before splitting, because RemoveEmptyEntries drops the empty pieces that
            // the leading double backslash produces.
            if (variablePath.StartsWith(@"\\"))
            {
                isNetworkPath = true;
            }

            // For example, \\srv\share\[Name] gives srv, share and [Name]; doubled separators
            // inside the path also collapse.
            string[] pathParts = variablePath.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);

            if (pathParts == null || (pathParts.Length == 0))
            {
                throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax);
            }

            // create all the path components
            foreach (string part in pathParts)
            {
                m_components.Add(new PathComponent(m_variablesManager, m_counter, part));
            }

            // pre solve all components
            foreach (PathComponent component in m_components)
            {
                // Every segment is parsed before any check below, since Rooted and the Has
                // properties read the parsed parts.
                component.PreSolve();
            }


            // check that the absolut path rule is solid
            if (!isNetworkPath)
            {
                // A local path must start with a drive such as C: or with a path variable in the
                // first segment. Network paths skip this because the \\ prefix roots them.
                if (!m_components[0].Rooted)
                {
                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_AbsPathNeeded);
                }
            }

            // check that only one path variable is in the path
            int count = 0;
            foreach (PathComponent component in m_components)
            {
                // count is already above zero for every segment after the first, so this throws
                // when any later segment holds a path variable. The first segment may hold one or
                // more.
                if (component.HasPathVariables && count > 0)
                {
                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_MultiplePathVars);
                }
                count++;
            }

            // check if counter are in the path
            bool hasCounterVariable = m_components[m_components.Count-1].HasCounterVariables;
            bool isCounterPath = false;
            string solvedPath;
            // Rebuilds the whole path on each pass. With template C:\Out\log[C] and extension txt,
            // the first pass gives C:\Out\log1.txt. If that file exists, the counter rises to 2
            // and the next pass tries C:\Out\log2.txt, and so on until a name is free.
            do
            {
                // solve all components
                if(isNetworkPath)
                {
                    // Path.Combine keeps the leading \\ because it already ends in a separator, so
                    // the first segment becomes the server name.
                    solvedPath = PathHelper.NetworkStartPath;
                }
                else
                {
                    solvedPath = "";
                }
                
                foreach (PathComponent component in m_components)
                {
                    string compPath = component.Solve();
                    // Path.Combine("C:", "Out") would give the drive-relative C:Out, so a
                    // backslash is added after a bare drive first.
                    if (solvedPath.EndsWith(":"))
                    {
                        solvedPath += "\\";
                    }
                    solvedPath = Path.Combine(solvedPath, compPath);
                }

                // add a trailing slash if the path should be a directory
                if (!isFile)
                {
                    // With the trailing backslash, Path.GetFileName later yields an empty string
                    // and the file checks below are skipped, while Path.GetDirectoryName returns
                    // the directory itself.
                    solvedPath += "\\";
                }
                else
                {
                    // set file extension
                    if (!string.IsNullOrEmpty(fileExtension))
                    {
                        solvedPath = solvedPath + "." + fileExtension;
                    }
                }

                isCounterPath = false;

                // check the counter here if the path has counter
                if (hasCounterVariable)
                {
                    // A file template only skips existing files, and a directory template only
                    // skips existing directories. A directory that has the candidate file name
                    // does not raise the counter.
                    if (isFile)
                    {
                        if (File.Exists(solvedPath))
                        {
                            isCounterPath = true;
                            m_counter.Increase();
                        }
                    }
                    else
                    {
                        if (Directory.Exists(solvedPath))
                        {
                            isCounterPath = true;
                            m_counter.Increase();
                        }
                    }
                }
            } while (hasCounterVariable && isCounterPath == true);

            // check if the path is valid
            string path = Path.GetDirectoryName(solvedPath) ?? string.Empty;

            // Any listed character in the directory part stops the call with a SyntaxException
            // naming the first such character in list order.
            foreach (char c in m_invalidPathChars)
            {
                string comp = string.Empty;
                comp += c.ToString();
                if (path.Contains(comp))
                {
                    throw new SyntaxException(string.Format(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidCharacter, c));
                }
            }

            // check if the file is valid
            string file = Path.GetFileName(solvedPath);
            if (!string.IsNullOrEmpty(file))
            {
                // The platform's invalid file name characters include ':' and others that the
                // directory check lets through.
                foreach (char c in Path.GetInvalidFileNameChars())
                {
                    string comp = string.Empty;
                    comp += c.ToString();
                    if (file.Contains(comp))
                    {
                        throw new SyntaxException(string.Format(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidCharacter, c));
                    }
                }

                // A file result must already exist unless a counter named it, or it contains "\PN\"
                // (case-sensitive) or ends with ".zip". This throws SystemException, not SyntaxException.
                if (!hasCounterVariable && !File.Exists(solvedPath) && !solvedPath.Contains(@"\PN\") && !solvedPath.EndsWith(".zip"))
                {
                    throw new SystemException(string.Format(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_PathNotFound, solvedPath));
                }
            }

            
            // the path is correct, solve all variables and return the path
            return solvedPath;
        }

        public Dictionary<string, string> GetVariables()
        {
            return m_variablesManager.GetVariables();
        }

    }

    class PathComponent
    {
        VariablesManager m_variablesManager;
        private readonly CounterManager m_counter;
        string m_path;
        List<PathComponentPart> m_parts = new List<PathComponentPart>();

        bool m_containsPathVariables;
        bool m_containsCounter;

        /// <summary>
        /// pathPart is one backslash-free segment of the template. It is not parsed until PreSolve
        /// runs, and PreSolve must run exactly once before Rooted, Solve or the Has properties are
        /// used, since a second run would append the parts again.
        /// </summary>
        public PathComponent(VariablesManager variablesManager, CounterManager counter, string pathPart)
        {
            m_variablesManager = variablesManager;
            m_counter = counter;
            m_path = pathPart;
        }

        public void PreSolve()
        {
            int startIndex = 0;
            while (true)
            {
                // Walks the segment left to right: text before each '[' becomes a literal part,
                // and text up to the next ']' becomes a variable part. For example,
                // file_[D:YYMMDD]_[C] yields literal file_, variable D:YYMMDD, literal _ and
                // variable C.
                int openBracketPosition = m_path.IndexOf('[', startIndex);
                if (openBracketPosition == -1)
                {
                    PathComponentPart parth = new PathComponentPart();
                    parth.m_isVariable = false;
                    parth.m_name = m_path.Substring(startIndex, m_path.Length - startIndex);
                    m_parts.Add(parth);
                    break;
                }

                // No empty literal is added when a '[' follows directly, as at the segment start
                // or between two variables.
                if (openBracketPosition > startIndex)
                {
                    PathComponentPart parth = new PathComponentPart();
                    parth.m_isVariable = false;
                    parth.m_name = m_path.Substring(startIndex, openBracketPosition - startIndex);
                    m_parts.Add(parth);
                }
                
                startIndex = openBracketPosition + 1;

                int closeBracketPosition = m_path.IndexOf(']', startIndex);
                if (closeBracketPosition == -1)
                {
                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_SquareBrackets);
                }

                PathComponentPart pathPart = new PathComponentPart();
                pathPart.m_isVariable = true;
                pathPart.m_name = m_path.Substring(startIndex, closeBracketPosition - startIndex);
                m_parts.Add(pathPart);

                // A ']' at the very end stops without adding an empty trailing literal. Otherwise
                // scanning resumes after it, and a remainder with no further '[' becomes the final
                // literal.
                if ((closeBracketPosition) == m_path.Length - 1)
                {
                    break;
                }
                else
                {
                    startIndex = closeBracketPosition + 1;
                }
            }

            // check if this path component is a path variable
            m_containsPathVariables = false;
            foreach (PathComponentPart part in m_parts)
            {
                if (part.m_isVariable)
                {
                    // GetVariableType throws SyntaxException for names that are neither built in
                    // nor defined, which is what rejects unknown variables during parsing.
                    if (m_variablesManager.GetVariableType(part.m_name) == VariableType.PathVariable)
                    {
                        m_containsPathVariables = true;
                    }

                    // check if this component contains the counter variable
                    if (part.m_name == "C")
                    {
                        // Only the exact name C counts, and the match is case-sensitive.
                        m_containsCounter = true;
                    }
                }
            }
        }

        /// <summary>
        /// Replaces each variable part with its current value and joins the parts. A segment
        /// holding a path variable joins with Path.Combine, so [Base]x with Base set to D:\Data
        /// becomes D:\Data\x. Other segments use plain concatenation, so file_[C] with counter 3
        /// becomes file_3.
        /// </summary>
        public string Solve()
        {
            string component = "";
            foreach (PathComponentPart part in m_parts)
            {
                string compPart;
                if (part.m_isVariable)
                {
                    compPart = m_variablesManager.GetVariableValue(part.m_name);
                }
                else
                {
                    compPart = part.m_name;
                }

                if (m_containsPathVariables)
                {
                    component = Path.Combine(component, compPart);
                }
                else
                {
                    component = component + compPart;
                }
            }
            return component;
        }

        public bool Rooted
        {
            get
            {
                // The first part of the segment decides. A variable counts as rooted only when it
                // is a path variable, and a literal only when its second character is ':', so C:
                // and C:abc qualify while Out does not.
                if (m_parts[0].m_isVariable)
                {
                    return 
                        (m_variablesManager.GetVariableType(m_parts[0].m_name) == VariableType.PathVariable);
                }
                else
                {
                    if ((m_parts[0].m_name.Length >= 2) && 
                        (m_parts[0].m_name[1] == ":".ToCharArray()[0]))
                    {
                        return true;
                    }

                    return false;
                }
            }
        }

        public bool HasPathVariables
        {
            get
            {
                return m_containsPathVariables;
            }
        }

        public bool HasCounterVariables
        {
            get
            {
                return m_containsCounter;
            }
        }
    }

    class VariablesManager
    {
        private CounterManager m_counter;
        /// <summary>
        /// Captured once when the manager is built, so every date and time variable of one
        /// PathVariables instance shows the same moment across all its SolvePath calls.
        /// </summary>
        readonly DateTime m_now = DateTime.Now;
        Dictionary<string, Variable> m_variables = new Dictionary<string, Variable>();

        internal VariablesManager(CounterManager counter)
        {
            m_counter = counter;
        }

        /// <summary>
        /// An existing name is left untouched, keeping its type and value. A new one is a String
        /// variable with an empty value, so it resolves to an empty string before any
        /// SetVariableValue.
        /// </summary>
        internal void DefineVariable(string variableName)
        {
            if (m_variables.ContainsKey(variableName))
            {
                return;
            }

            Variable variable = new Variable();
            variable.m_name = variableName;
            variable.m_type = VariableType.String;
            variable.m_value = string.Empty;

            m_variables.Add(variableName, variable);
        }

        internal void DefineVariable(string variableName, VariableType variableType)
        {
            // Redefining only changes the type and keeps the value. A new variable gets no value,
            // so reading it throws VarNotAvailable until SetVariableValue is called.
            if (m_variables.ContainsKey(variableName))
            {
                m_variables[variableName].m_type = variableType;
                return;
            }

            Variable variable = new Variable();
            variable.m_name = variableName;
            variable.m_type = variableType;

            m_variables.Add(variable.m_name, variable);
        }

        /// <summary>
        /// Only defined names may be set. The value gets the same slash normalization as the
        /// template, so path variable values can mix separators.
        /// </summary>
        internal void SetVariableValue(string variableName, string variableValue)
        {
            if (!m_variables.ContainsKey(variableName))
            {
                throw new SyntaxException(string.Format(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_UnknownVar, variableName));
            }

            variableValue = variableValue.Replace('/', '\\');
            m_variables[variableName].m_value = variableValue;
        }

        internal string GetVariableValue(string variableName)
        {
            // Built-in names are recognized before the user table, so a defined variable named C,
            // or one starting with D: or T:, is never read.
            if (variableName.StartsWith("D:"))
            {
                return GetDate(variableName);
            }

            if (variableName.StartsWith("T:"))
            {
                return GetTime(variableName);
            }

            if (variableName == "C")
            {
                return m_counter.Value.ToString();
            }

            if (!m_variables.ContainsKey(variableName))
            {
                throw new SyntaxException(string.Format(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_UnknownVar, variableName));
            }

            if (m_variables[variableName].m_value == null)
            {
                throw new SyntaxException(string.Format(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_VarNotAvailable, variableName));
            }

            return m_variables[variableName].m_value;
        }

        /// <summary>
        /// Built-ins report Internal, which keeps them from counting as path variables or as a
        /// rooted first part.
        /// </summary>
        internal VariableType GetVariableType(string variableName)
        {
            if (variableName.StartsWith("D:"))
            {
                return VariableType.Internal;
            }

            if (variableName.StartsWith("T:"))
            {
                return VariableType.Internal;
            }

            if (variableName == "C")
            {
                return VariableType.Internal;
            }

            if (!m_variables.ContainsKey(variableName))
            {
                throw new SyntaxException(string.Format(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_UnknownVar, variableName));
            }
            return m_variables[variableName].m_type;
        }

        /// <summary>
        /// Copies the user-defined names and their stored values into a new dictionary. Built-in
        /// names are absent, and values may be null.
        /// </summary>
        internal Dictionary<string, string> GetVariables()
        {
            Dictionary<string, string> variables = new Dictionary<string, string>();
            foreach (KeyValuePair<string, Variable> v in m_variables)
            {
                variables.Add(v.Key, v.Value.m_value);
            }

            return variables;
        }

        /// <summary>
        /// Expands a D: format: MM gives the two-digit month, DD the two-digit day, YYYY the year
        /// and YY its last two digits; any other character is copied as is. With month 3 and day 7,
        /// D:DD.MM gives 07.03.
        /// </summary>
        private string GetDate(string variableName)
        {
            Int32 year = m_now.Year;
            string day = m_now.Day.ToString();
            string month = m_now.Month.ToString();
            if (month.Length == 1)
            {
                month = "0" + month;
            }

            if (day.Length == 1)
            {
                day = "0" + day;
            }

            string y = year.ToString();

            if (variableName.Contains(":"))
            {
                string[] dateVars = variableName.Split(':');
                // Splitting on ':' must give exactly two pieces, so an empty format such as D:
                // throws, and so does a second colon as in D:DD:MM.
                if ((dateVars == null) || (dateVars.Length != 2) || (dateVars[1].Length == 0))
                {
                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongDateFormat);
                }
                else
                {
                    string dateTypes = dateVars[1];
                    string resultDate = "";
                    int count = 0;
                    for (int i = 0; i < dateTypes.Length; i++)
                    {
                        char c = dateTypes[i];

                        switch (c)
                        {
                            case 'M':
                                // M must come in pairs. A lone M at the end, or one followed by
                                // another letter, throws, and MMM consumes one pair and then fails
                                // on the last M.
                                if (i == dateTypes.Length - 1)
                                {
                                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongDateFormat);
                                }

                                if (dateTypes[i + 1] != 'M')
                                {
                                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongDateFormat);
                                }

                                resultDate += month;

                                ++i;
                                break;
                            case 'D':
                                if (i == dateTypes.Length - 1)
                                {
                                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongDateFormat);
                                }

                                if (dateTypes[i + 1] != 'D')
                                {
                                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongDateFormat);
                                }

                                resultDate += day;

                                ++i;
                                break;
                            case 'Y':
                                // Counts the run of consecutive Y: four gives the full year, two
                                // gives its third and fourth digits, and any other length throws.
                                // i is moved to the run's last Y so the loop's step lands just
                                // after it.
                                count = 1;
                                for (int j = i + 1; j < dateTypes.Length; j++)
                                {
                                    if (dateTypes[j] != 'Y')
                                    {
                                        break;
                                    }
                                    count++;
                                }

                                if (count == 4)
                                {
                                    resultDate += year.ToString();
                                }
                                else
                                {
                                    if (count == 2)
                                    {
                                        resultDate = resultDate + y[2] + y[3];
                                    }
                                    else
                                    {
                                        throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongDateFormat);
                                    }
                                }

                                i += count - 1;

                                break;
                            default:
                                // Letters other than M, D and Y, including lowercase ones, pass
                                // through unchanged, so separators such as - or . can be used.
                                resultDate = resultDate + dateTypes[i];
                                break;
                        }
                    }

                    return resultDate;
                }
            }
            else
            {
                return m_now.Year.ToString() + month + day;
            }
        }

        /// <summary>
        /// Expands a T: format the same way: HH, MM and SS give the hour, minute and second, each
        /// padded to two digits, and other characters are copied. With hour 9, minute 5 and second
        /// 30, T:HH-MM-SS gives 09-05-30; here MM means minutes.
        /// </summary>
        private string GetTime(string variableName)
        {
            string hour = m_now.Hour.ToString();
            string minute = m_now.Minute.ToString();
            string second = m_now.Second.ToString();

            if (hour.Length == 1)
            {
                hour = "0" + hour;
            }

            if (minute.Length == 1)
            {
                minute = "0" + minute;
            }

            if (second.Length == 1)
            {
                second = "0" + second;
            }

            if (variableName.Contains(":"))
            {
                string[] timeVars = variableName.Split(':');
                // A colon cannot serve as a separator, since T:HH:MM splits into three pieces and
                // throws.
                if ((timeVars == null) || (timeVars.Length != 2) || (timeVars[1].Length == 0))
                {
                    throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongTimeFormat);
                }

                string timeTypes = timeVars[1];
                string resultTime = "";
                for (int i = 0; i < timeTypes.Length; i++)
                {
                    char c = timeTypes[i];
                    switch (c)
                    {
                        case 'H':
                            if (i == timeTypes.Length - 1)
                            {
                                throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongTimeFormat);
                            }

                            if (timeTypes[i + 1] != 'H')
                            {
                                throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongTimeFormat);
                            }

                            resultTime += hour;

                            ++i;
                            break;
                        case 'M':
                            if (i == timeTypes.Length - 1)
                            {
                                throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongTimeFormat);
                            }

                            if (timeTypes[i + 1] != 'M')
                            {
                                throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongTimeFormat);
                            }

                            resultTime += minute;

                            ++i;
                            break;
                        case 'S':
                            if (i == timeTypes.Length - 1)
                            {
                                throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongTimeFormat);
                            }

                            if (timeTypes[i + 1] != 'S')
                            {
                                throw new SyntaxException(FenroNor.PlantToolsCommon.Resources.PlantToolsCommon.Msg_InvalidSyntax_WrongTimeFormat);
                            }

                            resultTime += second;

                            ++i;
                            break;
                        default:
                            resultTime = resultTime + timeTypes[i];
                            break;
                    }
                }

                return resultTime;
            }
            else
            {
                return hour + minute + second;
            }
        }
    }

    /// <summary>
    /// Starts at 1, so the first candidate of a counter template uses 1. Increase only ever adds
    /// one, and Reset returns the value to 1.
    /// </summary>
    class CounterManager
    {
        int m_value = 1;

        public int Value
        {
            get
            {
                return m_value;
            }
        }

        public void Reset()
        {
            m_value = 1;
        }

        public void Increase()
        {
            ++m_value;
        }
    }
}
