// Stand-in for Revit's TaskDialog: printed to the console, answered from the queue Answers or else by its default button.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.UI
{
    /// <summary>
    /// Show takes the next queued answer, else DefaultButton if set, else the first common button
    /// from Ok through Close, else Close; unlike Revit, no window appears and no user chooses.
    /// </summary>
    [Flags]
    public enum TaskDialogCommonButtons { None = 0, Ok = 1, Yes = 2, No = 4, Cancel = 8, Retry = 16, Close = 32 }

    public enum TaskDialogResult { None = 0, Ok = 1, Cancel = 2, Retry = 4, Yes = 6, No = 7, Close = 8, CommandLink1 = 1001, CommandLink2 = 1002, CommandLink3 = 1003, CommandLink4 = 1004 }


    public class TaskDialog : IDisposable
    {
        /// <summary>Stand-in only: answers for the next dialogs (the host fills it from its command line; tests set it).</summary>
        public static Queue<TaskDialogResult> Answers { get; } = new Queue<TaskDialogResult>();

        /// <summary>Stand-in only: the text of every dialog shown, in order.</summary>
        public static List<string> Shown { get; } = new List<string>();

        public TaskDialog(string title) { Title = title; }

        public string Title { get; set; }
        public string MainInstruction { get; set; }
        public string MainContent { get; set; }
        public TaskDialogCommonButtons CommonButtons { get; set; }
        public TaskDialogResult DefaultButton { get; set; }

        public TaskDialogResult Show()
        {
            var answer = Answers.Count > 0 ? Answers.Dequeue() : Default();
            string text = "[TaskDialog] " + Title + ": " + MainInstruction
                + (string.IsNullOrEmpty(MainContent) ? "" : " | " + MainContent)
                + " -> " + answer;
            Shown.Add(text);
            Console.WriteLine(text);
            return answer;
        }

        private TaskDialogResult Default()
        {
            if (DefaultButton != TaskDialogResult.None) return DefaultButton;
            foreach (var b in new[] { TaskDialogCommonButtons.Ok, TaskDialogCommonButtons.Yes, TaskDialogCommonButtons.No, TaskDialogCommonButtons.Cancel, TaskDialogCommonButtons.Retry, TaskDialogCommonButtons.Close })
                if ((CommonButtons & b) != 0) return (TaskDialogResult)Enum.Parse(typeof(TaskDialogResult), b.ToString());
            return TaskDialogResult.Close;
        }

        public static TaskDialogResult Show(string title, string mainInstruction) { return Show(title, mainInstruction, TaskDialogCommonButtons.None); }

        public static TaskDialogResult Show(string title, string mainInstruction, TaskDialogCommonButtons buttons)
        {
            return new TaskDialog(title) { MainInstruction = mainInstruction, CommonButtons = buttons }.Show();
        }

        public static TaskDialogResult Show(string title, string mainInstruction, TaskDialogCommonButtons buttons, TaskDialogResult defaultButton)
        {
            return new TaskDialog(title) { MainInstruction = mainInstruction, CommonButtons = buttons, DefaultButton = defaultButton }.Show();
        }

        public void Dispose() { }
    }
}
