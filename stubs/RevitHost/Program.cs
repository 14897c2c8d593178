// Stand-in for the Revit host program: the one short example that does Revit's part for the add-ins. It reads the
// *.addin manifests of a folder in name order, loads each assembly and calls OnStartup (a failure, e.g. WPF under Mono,
// is reported and the next add-in goes on), prints the ribbon, opens the model file, runs the command or macro named
// on the command line with the picks and dialog answers given, runs queued external events and Idling, prints the
// TaskDialogs (as they show), the result (a Cancelled or Failed command's changes rolled back) and the model's changes,
// closes the model (DocumentClosing), saves it and shuts the add-ins down. Usage: USAGE.txt.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Macros;
using Autodesk.Windows;

namespace RevitHost
{
    internal static class Program
    {
        private class AddIn
        {
            public string Manifest, Type, Name, AssemblyPath, ClassName;
            public IExternalApplication Instance;
        }

        /// <summary>The user's clicks (--click), in order; the next one acts on an open form.</summary>
        private static readonly List<string> clicks = new List<string>();
        private static int clicked;

        [STAThread]
        private static int Main(string[] args)
        {
            string addinsDir = Path.Combine("out", "Addins"), model = null, command = null, saveAs = null;
            bool save = true;
            var picks = new List<string>();
            var answers = new List<string>();
            var selection = new List<ElementId>();
            var app = new Application();
            try
            {
                for (int i = 0; i < args.Length; i++)
                {
                    string a = args[i];
                    Func<string> next = () => { if (++i >= args.Length) throw new ArgumentException(a + " needs a value"); return args[i]; };
                    switch (a)
                    {
                        case "--addins": addinsDir = next(); break;
                        case "--pick": picks.Add(next()); break;
                        case "--picks": picks.AddRange(File.ReadAllLines(next()).Select(l => l.Trim()).Where(l => l.Length > 0 && !l.StartsWith("#"))); break;
                        case "--answer": answers.Add(next()); break;
                        case "--click": clicks.Add(next()); break;
                        case "--select": selection.AddRange(next().Split(',').Select(s => new ElementId(int.Parse(s)))); break;
                        case "--shared-parameters": app.SharedParametersFilename = Path.GetFullPath(next()); break;
                        case "--language": app.Language = (LanguageType)Enum.Parse(typeof(LanguageType), next(), true); break;
                        case "--save-as": saveAs = next(); break;
                        case "--no-save": save = false; break;
                        case "--help": case "-h": return Usage(null);
                        default:
                            if (a.StartsWith("--")) return Usage("unknown option " + a);
                            if (model == null) model = a; else if (command == null) command = a; else return Usage("too many arguments");
                            break;
                    }
                }
                if (model == null) return Usage("no model file given");
                foreach (var s in answers) TaskDialog.Answers.Enqueue((TaskDialogResult)Enum.Parse(typeof(TaskDialogResult), s, true));
            }
            catch (Exception e) when (e is ArgumentException || e is IOException || e is FormatException)
            {
                return Usage(e.Message);
            }

            var uiapp = new UIApplication(app);
            System.Windows.Forms.Application.Idle += AnswerMessageBoxes;
            // as Revit does: an add-in's dependency is taken from the add-ins folder by name, whatever version is asked
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
            {
                string name = new AssemblyName(e.Name).Name;
                var loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(x => x.GetName().Name == name);
                if (loaded != null) return loaded;
                string path = Path.Combine(addinsDir, name + ".dll");
                return File.Exists(path) ? Assembly.LoadFrom(path) : null;
            };

            // 1. add-ins: manifests in name order, OnStartup each
            var addins = ReadManifests(addinsDir);
            foreach (var ad in addins.Where(x => x.Type == "Application"))
            {
                try
                {
                    var asm = Assembly.LoadFrom(ad.AssemblyPath);
                    ad.Instance = (IExternalApplication)Activator.CreateInstance(asm.GetType(ad.ClassName, true));
                    var result = ad.Instance.OnStartup(new UIControlledApplication(uiapp));
                    Console.WriteLine("[Startup] " + ad.Name + " (" + ad.ClassName + "): " + result);
                }
                catch (Exception e)
                {
                    ad.Instance = null;
                    Console.WriteLine("[Startup] " + ad.Name + " (" + ad.ClassName + ") failed: " + Inner(e));
                }
            }
            foreach (var ad in addins.Where(x => x.Type == "Command")) Console.WriteLine("[Command] " + ad.Name + ": " + ad.ClassName);

            // 2. the ribbon, in ComponentManager's order
            foreach (var tab in ComponentManager.Ribbon.Tabs)
            {
                Console.WriteLine("[Ribbon] tab " + tab.Id);
                foreach (var panel in tab.Panels)
                {
                    Console.WriteLine("[Ribbon]   panel " + (panel.Source == null ? panel.Id : panel.Source.Name));
                    if (panel.Source != null)
                        foreach (var item in panel.Source.Items)
                            Console.WriteLine("[Ribbon]     " + item.Id + " \"" + item.Text + "\"" + (item.CommandParameter == null ? "" : " -> " + item.CommandParameter));
                }
            }

            // 3. the model, the picks, the selection
            UIDocument uidoc;
            try
            {
                uidoc = uiapp.OpenAndActivateDocument(model);
            }
            catch (Exception e)
            {
                Console.WriteLine("[Model] cannot open " + model + ": " + Inner(e));
                return 3;
            }
            Console.WriteLine("[Model] " + uidoc.Document.PathName + ": " + new FilteredElementCollector(uidoc.Document).GetElementCount() + " elements");
            foreach (var p in picks) uidoc.Selection.Picks.Enqueue(ParsePick(p));
            uidoc.Selection.SetElementIds(selection);
            if (selection.Count > 0) Console.WriteLine("[Selection] " + string.Join(", ", uidoc.Selection.GetElementIds().Select(i => uidoc.Document.GetElement(i))));

            // 4. the command or macro
            Result outcome = Result.Succeeded;
            if (command != null)
            {
                string clipboard = Clipboard();
                // as Revit does: what a command that ends Cancelled or Failed changed is rolled back
                var group = new TransactionGroup(uidoc.Document, command);
                group.Start();
                try { outcome = command.Contains(":") ? RunMacro(command, addinsDir, uiapp) : RunCommand(command, addins, addinsDir, uiapp); }
                catch (Exception e) { Console.WriteLine("[Run] " + command + " threw " + Inner(e)); outcome = Result.Failed; }
                if (outcome == Result.Succeeded) group.Assimilate();
                else { group.RollBack(); Console.WriteLine("[Run] " + outcome + ": the command's changes are rolled back"); }
                string after = Clipboard();
                if (after != clipboard) Console.WriteLine("[Clipboard] " + after);
            }

            // 5. external events and Idling, until nothing more is raised; then the user's next click on an open form
            for (int round = 0; round < 10 + clicks.Count; round++)
            {
                int n = ExternalEvent.RunPending(uiapp);
                int idlers = uiapp.RaiseIdling();
                if (round == 0 && idlers > 0) Console.WriteLine("[Idling] " + idlers + " handler(s)");
                if (n == 0 && clicked < clicks.Count) n = Click(clicks[clicked++]);
                if (n == 0) break;
            }

            // 6. changes; the model closed (DocumentClosing) and saved; shutdown
            var doc = uidoc.Document;
            foreach (var line in doc.ChangeLog) Console.WriteLine("[Changes] " + line);
            if (doc.ChangeLog.Count == 0) Console.WriteLine("[Changes] none");
            Console.WriteLine("[Model] closing " + doc.Title);
            try { doc.Close(false); }
            catch (Exception e) { Console.WriteLine("[Model] a DocumentClosing handler failed: " + Inner(e)); }
            if (save)
            {
                if (saveAs != null) doc.SaveAs(saveAs); else doc.Save();
                Console.WriteLine("[Model] saved " + doc.PathName);
            }
            foreach (var ad in addins.Where(x => x.Instance != null))
            {
                try { ad.Instance.OnShutdown(new UIControlledApplication(uiapp)); }
                catch (Exception e) { Console.WriteLine("[Shutdown] " + ad.Name + " failed: " + Inner(e)); }
            }
            return outcome == Result.Succeeded ? 0 : outcome == Result.Cancelled ? 1 : 2;
        }

        private static int Usage(string error)
        {
            if (error != null) Console.Error.WriteLine("RevitHost: " + error);
            var usage = Path.Combine(Path.GetDirectoryName(typeof(Program).Assembly.Location), "USAGE.txt");
            Console.Error.WriteLine(File.Exists(usage) ? File.ReadAllText(usage) : "usage: RevitHost.exe [--addins DIR] [--pick SPEC]... MODEL.xml [COMMAND]");
            return error == null ? 0 : 64;
        }

        private static string Inner(Exception e)
        {
            while ((e is TargetInvocationException || e is TypeInitializationException) && e.InnerException != null) e = e.InnerException;
            return e.GetType().Name + ": " + e.Message;
        }

        private static List<AddIn> ReadManifests(string dir)
        {
            var list = new List<AddIn>();
            if (!Directory.Exists(dir)) { Console.WriteLine("[AddIns] no folder " + dir); return list; }
            foreach (var file in Directory.GetFiles(dir, "*.addin").OrderBy(f => Path.GetFileName(f), StringComparer.OrdinalIgnoreCase))
            {
                try
                {
                    foreach (var x in XElement.Load(file).Elements("AddIn"))
                    {
                        string asm = ((string)x.Element("Assembly") ?? "").Trim().Replace('\\', Path.DirectorySeparatorChar);
                        list.Add(new AddIn
                        {
                            Manifest = file,
                            Type = (string)x.Attribute("Type"),
                            Name = ((string)x.Element("Name") ?? (string)x.Element("Text") ?? Path.GetFileNameWithoutExtension(file)).Trim(),
                            AssemblyPath = Path.IsPathRooted(asm) ? asm : Path.Combine(Path.GetDirectoryName(Path.GetFullPath(file)), asm),
                            ClassName = ((string)x.Element("FullClassName") ?? "").Trim()
                        });
                    }
                    Console.WriteLine("[AddIns] " + Path.GetFileName(file));
                }
                catch (Exception e) { Console.WriteLine("[AddIns] " + Path.GetFileName(file) + " unreadable: " + e.Message); }
            }
            return list;
        }

        /// <summary>"12" picks element 12; "12@x,y,z" the point (feet) on element 12; "@x,y,z" a free point; "finish" ends a multiple pick; "71:60" or "71/60" element 60 of the model that link instance 71 shows.</summary>
        private static Reference ParsePick(string spec)
        {
            if (spec == "finish") return new Reference(ElementId.InvalidElementId, null);
            int colon = spec.IndexOfAny(new[] { ':', '/' });
            if (colon > 0) return new Reference(new ElementId(int.Parse(spec.Substring(0, colon))), new ElementId(int.Parse(spec.Substring(colon + 1))), null);
            int at = spec.IndexOf('@');
            var id = at == 0 ? ElementId.InvalidElementId : new ElementId(int.Parse(at < 0 ? spec : spec.Substring(0, at)));
            XYZ point = null;
            if (at >= 0)
            {
                var v = spec.Substring(at + 1).Split(',').Select(s => double.Parse(s, System.Globalization.CultureInfo.InvariantCulture)).ToArray();
                point = new XYZ(v[0], v[1], v.Length > 2 ? v[2] : 0);
            }
            return new Reference(id, point);
        }

        private static Type FindType(string fullName, IEnumerable<string> assemblies)
        {
            foreach (var path in assemblies.Distinct())
            {
                if (!File.Exists(path)) continue;
                try
                {
                    var t = Assembly.LoadFrom(path).GetType(fullName, false);
                    if (t != null) return t;
                }
                catch (BadImageFormatException) { }
            }
            return null;
        }

        private static Result RunCommand(string className, List<AddIn> addins, string dir, UIApplication uiapp)
        {
            var candidates = addins.Select(a => a.AssemblyPath).Concat(Directory.GetFiles(dir, "*.dll").OrderBy(f => f));
            var type = FindType(className, candidates);
            if (type == null) throw new TypeLoadException("no class " + className + " in the add-in assemblies of " + dir);
            var cmd = (IExternalCommand)Activator.CreateInstance(type);
            string message = "";
            var elements = new ElementSet();
            Console.WriteLine("[Run] " + className);
            var result = cmd.Execute(new ExternalCommandData(uiapp), ref message, elements);
            Console.WriteLine("[Result] " + result + (string.IsNullOrEmpty(message) ? "" : " (message: " + message + ")"));
            return result;
        }

        /// <summary>"Assembly:Namespace.Class.Method": loads Assembly.dll of the folder, attaches the macro module, calls the public method.</summary>
        private static Result RunMacro(string spec, string dir, UIApplication uiapp)
        {
            var parts = spec.Split(new[] { ':' }, 2);
            int dot = parts[1].LastIndexOf('.');
            string className = parts[1].Substring(0, dot), methodName = parts[1].Substring(dot + 1);
            var type = FindType(className, new[] { Path.Combine(dir, parts[0] + ".dll") });
            if (type == null) throw new TypeLoadException("no class " + className + " in " + Path.Combine(dir, parts[0] + ".dll"));
            var module = (ApplicationEntryPoint)Activator.CreateInstance(type);
            Console.WriteLine("[Run] macro " + className + "." + methodName);
            module.Initialize(uiapp);
            try { type.GetMethod(methodName, BindingFlags.Public | BindingFlags.Instance, null, Type.EmptyTypes, null).Invoke(module, null); }
            finally { module.Close(); }
            Console.WriteLine("[Result] Succeeded");
            return Result.Succeeded;
        }

        /// <summary>The clipboard's text (a command may leave its report there); null without a display.</summary>
        private static string Clipboard()
        {
            try { return System.Windows.Forms.Clipboard.ContainsText() ? System.Windows.Forms.Clipboard.GetText() : ""; }
            catch (Exception) { return null; }
        }

        /// <summary>The user's click on a control of an open form (of the form given): "name" presses a button (ticks or clears a check box), "name=value" picks the item (or types the text).</summary>
        private static int Click(string spec, System.Windows.Forms.Form form = null)
        {
            int eq = spec.IndexOf('=');
            string name = eq < 0 ? spec : spec.Substring(0, eq);
            var control = (form == null ? System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>() : new[] { form })
                .Select(f => Find(f, name)).FirstOrDefault(c => c != null);
            Console.WriteLine("[Click] " + spec + (control == null ? ": no such control on an open form" : ""));
            if (control is System.Windows.Forms.ComboBox cb && eq >= 0 && cb.FindStringExact(spec.Substring(eq + 1)) >= 0) cb.SelectedIndex = cb.FindStringExact(spec.Substring(eq + 1));
            else if (control != null && eq >= 0) control.Text = spec.Substring(eq + 1);
            else if (control is System.Windows.Forms.IButtonControl b) b.PerformClick();
            else if (control is System.Windows.Forms.CheckBox box) box.Checked = !box.Checked;
            return 1;
        }

        /// <summary>The control of the form that a click names: by its name, else by its text (a button "OK" that has no name).</summary>
        private static System.Windows.Forms.Control Find(System.Windows.Forms.Control form, string name)
        {
            var all = All(form).ToList();
            return all.FirstOrDefault(c => c.Name == name) ?? all.FirstOrDefault(c => c.Text == name);
        }

        private static IEnumerable<System.Windows.Forms.Control> All(System.Windows.Forms.Control c)
        {
            return c.Controls.Cast<System.Windows.Forms.Control>().SelectMany(x => new[] { x }.Concat(All(x)));
        }

        /// <summary>Answers a WinForms modal form that a command shows (the user's click): a message box is printed and its default button pressed; a folder or file picker is cancelled; a part's own form takes the next --click, or is printed and closed.</summary>
        private static void AnswerMessageBoxes(object sender, EventArgs e)
        {
            foreach (var form in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().ToList())
            {
                if (form.Modal && form.GetType().Name == "DialogForm") // a folder or file picker: the user cancels it
                {
                    Console.WriteLine("[Dialog] " + form.Text + ": cancelled");
                    form.Close();
                    continue;
                }
                if (!form.Modal) continue;
                if (!form.GetType().Name.Contains("MessageBox")) // a part's own modal form: the next click acts on it, or it is closed
                {
                    if (clicked < clicks.Count && Find(form, clicks[clicked].Split('=')[0]) != null) Click(clicks[clicked++], form);
                    else { Console.WriteLine("[Form] " + form.Text + " (" + form.GetType().Name + "): " + string.Join(" ", form.Controls.Cast<System.Windows.Forms.Control>().Select(c => c.Text)) + ": closed, no click answers it"); form.Close(); }
                    continue;
                }
                var text = form.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance)
                    .Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(form)).FirstOrDefault(s => !string.IsNullOrEmpty(s) && s != form.Text);
                Console.WriteLine("[MessageBox] " + form.Text + ": " + text);
                if (form.AcceptButton is System.Windows.Forms.IButtonControl b) b.PerformClick(); else form.Close();
            }
        }
    }
}
