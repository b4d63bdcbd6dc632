/*
 * Sends each Setup message to the Logger and to Show. The base class leaves Show empty;
 * DisposableProgressMonitor makes it a window or console output. Indent and Outdent move both the
 * monitor's depth and the logger's, so nesting matches in both places. PrepareSteps sets a step
 * count and StepForward advances it, each calling Show with null so a display can redraw its
 * progress without adding a line.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ElviRa.Setup.Utility;

namespace ElviRa.Setup.Progress
{
    /// <summary>Reports what Setup does: to the log, and to whatever a subclass shows.</summary>
    public class ProgressMonitor
    {
        public enum Severity { Information, Warning, Error }

        readonly Logger _logger;
        int _indent;

        public ProgressMonitor(Logger logger) { _logger = logger; }

        protected int Steps { get; private set; }
        protected int Step { get; private set; }

        public void Message(string message) { Message(message, Severity.Information, null); }

        /// <summary>
        /// Builds one line from its parts. For example, Warning, "Copy failed" and an exception
        /// whose Message is "Access denied" give "WARNING: Copy failed (Access denied)";
        /// Information adds no prefix. The full exception text goes only to the log, after that
        /// line.
        /// </summary>
        public void Message(string message, Severity severity, Exception e)
        {
            string line = (severity == Severity.Information ? "" : severity.ToString().ToUpperInvariant() + ": ") + message
                + (e == null ? "" : " (" + e.Message + ")");
            // The logger pads by its own count, so the line goes in unpadded; only the copy for
            // Show gets the monitor's two spaces per level.
            _logger.WriteLine(line);
            Show(new string(' ', 2 * _indent) + line);
            if (e != null)
                _logger.WriteLine(e.ToString());
        }

        public void Indent()
        {
            _indent++;
            _logger.Indent();
        }

        public void Outdent()
        {
            // Clamped at zero so that extra Outdent calls cannot give a negative padding length.
            _indent = Math.Max(0, _indent - 1);
            _logger.Outdent();
        }

        public void PrepareSteps(int steps)
        {
            Steps = steps;
            Step = 0;
            Show(null);
        }

        public void StepForward()
        {
            // Capped at Steps, so extra calls leave the progress at its end.
            Step = Math.Min(Step + 1, Steps);
            Show(null);
        }

        /// <summary>Shows a line (null: only the step count changed).</summary>
        protected virtual void Show(string line) { }
    }

    /// <summary>A progress window, or in quiet mode the standard output.</summary>
    public class DisposableProgressMonitor : ProgressMonitor, IDisposable
    {
        readonly Form _window;
        readonly ProgressBar _bar;
        readonly TextBox _text;

        public DisposableProgressMonitor(Logger logger, bool showWindow) : base(logger)
        {
            // Without a window all three fields stay null, and Show then writes to the console.
            if (!showWindow)
                return;
            _window = new Form { Text = "ElviRa Setup", ClientSize = new Size(480, 300), FormBorderStyle = FormBorderStyle.FixedDialog, ControlBox = false, StartPosition = FormStartPosition.CenterScreen };
            _bar = new ProgressBar { Dock = DockStyle.Top, Height = 24 };
            _text = new TextBox { Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical };
            // The text box is added before the bar, and WinForms docks later-added controls first,
            // so the bar takes the top edge and the text fills the rest.
            _window.Controls.Add(_text);
            _window.Controls.Add(_bar);
            _window.Show();
        }

        protected override void Show(string line)
        {
            if (_window == null)
            {
                if (line != null)
                    Console.WriteLine(line);
                return;
            }
            if (line != null)
                _text.AppendText(line + Environment.NewLine);
            // Maximum is at least 1, so zero steps still give a valid range; Value stays inside it
            // because StepForward caps Step at Steps.
            _bar.Maximum = Math.Max(Steps, 1);
            _bar.Value = Step;
            // Lets the window repaint while Setup keeps this thread busy.
            Application.DoEvents();
        }

        public void Dispose()
        {
            if (_window != null)
                _window.Dispose();
        }
    }
}
