using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace VisionKitDemos.Tests
{
    /// <summary>
    /// Drives a form as a user would: its private handlers, its controls, and the modal boxes it
    /// shows, which are closed and recorded.
    /// </summary>
    public static class Ui
    {
        private const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;

        public static T Get<T>(object form, string field) => (T)form.GetType().GetField(field, Any).GetValue(form);

        public static object Call(object form, string method, params object[] args) => form.GetType().GetMethod(method, Any).Invoke(form, args);

        public static void Click(object form, string handler) => Call(form, handler, null, EventArgs.Empty);

        public static void Choose(object form, string combo, string entry)
        {
            ComboBox box = Get<ComboBox>(form, combo);
            box.SelectedIndex = box.FindString(entry);
        }

        /// <summary>
        /// Pumps the message loop until the condition holds or the time is up.
        /// </summary>
        public static bool WaitFor(Func<bool> condition, int milliseconds = 5000)
        {
            DateTime end = DateTime.Now.AddMilliseconds(milliseconds);
            while (!condition())
            {
                if (DateTime.Now > end)
                    return false;
                Application.DoEvents();
                Thread.Sleep(10);
            }
            return true;
        }

        /// <summary>
        /// Runs the action while a timer closes every modal box it opens; returns their texts.
        /// </summary>
        public static List<string> Boxes(Action action, int waitMilliseconds = 0)
        {
            List<string> texts = new List<string>();
            using (System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    {
                        FieldInfo text = box.GetType().GetField("msgbox_text", Any);
                        texts.Add(text != null ? (string)text.GetValue(box) : box.Text);
                        box.Close();
                    }
                };
                timer.Start();
                action();
                WaitFor(() => false, waitMilliseconds);
            }
            return texts;
        }
    }
}
