/*
 * Runs WinForms code under test with no person at the keyboard. Run starts an STA thread with a
 * 100 ms Forms timer, and each tick calls Answer. Answer records every open form and closes each
 * modal message box with the next queued DialogResult. The WinForms collection turns off parallel
 * runs for the classes in it, so their tests run one after another.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace SDKProNETWrapper.Tests
{
    [CollectionDefinition("WinForms", DisableParallelization = true)]
    public class WinFormsCollection { }

    /// <summary>Runs a test body on its own STA thread and plays the user: answers each message box and records it.</summary>
    internal sealed class Ui
    {
        public readonly List<string> Messages = new List<string>();
        public readonly List<Form> FormsSeen = new List<Form>();
        /// <summary>
        /// Answers are used in the order the message boxes appear. Once the queue is empty, every
        /// further box gets OK.
        /// </summary>
        private readonly Queue<DialogResult> answers;

        private Ui(DialogResult[] answers) { this.answers = new Queue<DialogResult>(answers); }

        public static Ui Run(Action<Ui> body, params DialogResult[] answers)
        {
            var ui = new Ui(answers);
            Exception error = null;
            var thread = new Thread(() =>
            {
                // A Forms timer ticks only while this thread pumps messages, as a modal message
                // box or Pump does.
                var timer = new System.Windows.Forms.Timer { Interval = 100 };
                timer.Tick += (s, e) => ui.Answer();
                timer.Start();
                // An exception in the body would otherwise be lost on this thread. It is caught
                // here, and Run rethrows it wrapped, with the original as the inner exception.
                try { body(ui); } catch (Exception ex) { error = ex; }
                timer.Stop();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            // The 60-second cap stops a box that nobody answers from hanging the test run.
            Assert.True(thread.Join(TimeSpan.FromSeconds(60)), "the UI did not finish");
            if (error != null) throw new Exception(error.Message, error);
            return ui;
        }

        public void Pump(Func<bool> until, int seconds)
        {
            var end = DateTime.Now.AddSeconds(seconds);
            // DoEvents lets the forms and the timer run, and the 20 ms sleep keeps the loop from
            // spinning.
            while (!until() && DateTime.Now < end) { Application.DoEvents(); Thread.Sleep(20); }
        }

        private void Answer()
        {
            // OpenForms is copied first because answering a box closes it, which changes the
            // collection during the loop.
            foreach (Form f in new ArrayList(Application.OpenForms))
            {
                if (!FormsSeen.Contains(f)) FormsSeen.Add(f);
                // Only modal forms whose type name contains MessageBox are answered. Other forms
                // are only recorded in FormsSeen.
                if (!f.Modal || !f.GetType().FullName.Contains("MessageBox")) continue;
                // The text comes from a nonpublic msgbox_text field when the message box type has
                // one, and from the window title otherwise.
                var text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(f) as string;
                Messages.Add(text ?? f.Text);
                f.DialogResult = answers.Count > 0 ? answers.Dequeue() : DialogResult.OK;
            }
        }
    }
}
