// Replacement of the extension framework's engine services (Autodesk.REX.Framework): help and about, icons, the progress window and the error list.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace Autodesk.REX.Framework
{
    /// <summary>
    /// Provides the engine's services, built from one environment: help and about for modules,
    /// module icons, a progress window and a list of messages. Help looks for the module's .chm,
    /// .html, .htm or .pdf file, first in its registered folder and then in its program-extension
    /// folder, and opens the first one found through the shell. The progress object clamps Steps to
    /// zero or more and Position to the range 0..Steps, and keeps these values whether or not a
    /// window exists. Changes reach the window only once Show has created it, and calls from
    /// another thread are queued to the window's thread with BeginInvoke. The error list keeps each
    /// message with its element and level. Its window is titled "Errors" if any entry is an error,
    /// "Warnings" if any is a warning, and "Messages" otherwise.
    /// </summary>
    public enum REXErrorLevel
    {
        REXLevelInfo,
        REXLevelWarning,
        REXLevelError,
    }

    /// <summary>The engine's services.</summary>
    public class REXSystem
    {
        internal REXSystem(REXEnvironment environment)
        {
            Modules = new REXModules(environment);
            Resources = new REXResources(environment);
        }

        public REXModules Modules { get; }
        public REXResources Resources { get; }
        public REXTools Tools { get; } = new REXTools();
        public IREXSystemErrors3 Errors { get; } = new REXSystemErrors();
    }

    public class REXTools
    {
        public IREXProgress Progress { get; } = new REXProgress();
    }

    /// <summary>Help and about of the modules.</summary>
    public class REXModules
    {
        private static readonly string[] HelpExtensions = { ".chm", ".html", ".htm", ".pdf" };
        private readonly REXEnvironment _environment;

        internal REXModules(REXEnvironment environment)
        {
            _environment = environment;
        }

        /// <summary>
        /// Opens the module's help file (&lt;module&gt;.chm/.html/.htm/.pdf in its registered folder or its
        /// program-extension folder) at the given context; returns the file, or null when the module has none.
        /// </summary>
        public string Help(string moduleName, long context)
        {
            string file = new[] { _environment.GetRegisteredModulePath(moduleName), _environment.GetModulePath(REXEnvironment.PathType.ProgramExtension, moduleName) }
                .Where(d => !string.IsNullOrEmpty(d))
                .SelectMany(d => HelpExtensions.Select(e => Path.Combine(d, moduleName + e)))
                .FirstOrDefault(File.Exists);
            if (file != null)
                Process.Start(new ProcessStartInfo(file) { UseShellExecute = true });
            return file;
        }

        /// <summary>Shows what a module says about itself: tab-separated assembly name, licence level, product name and version.</summary>
        public void About(string info)
        {
            string[] parts = (info ?? "").Split('\t');
            string product = parts.Length > 2 ? parts[2] : parts[0];
            string version = parts.Length > 3 ? parts[3] : "";
            MessageBox.Show(product + Environment.NewLine + version, product, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }

    public class REXResources
    {
        private readonly REXEnvironment _environment;

        internal REXResources(REXEnvironment environment)
        {
            _environment = environment;
        }

        /// <summary>The module's icon (&lt;module&gt;.ico in its registered folder), else the application icon.</summary>
        public object EngineIcon(string moduleName)
        {
            string folder = _environment.GetRegisteredModulePath(moduleName);
            string file = folder == null ? null : Path.Combine(folder, moduleName + ".ico");
            return file != null && File.Exists(file) ? new Icon(file) : SystemIcons.Application;
        }
    }

    public interface IREXProgress
    {
        int Steps { get; set; }
        int Position { get; set; }
        string Text { get; set; }
        string Header { get; set; }
        void Show(IWin32Window owner);
        void Hide();
        void Step();
    }

    /// <summary>
    /// A progress window: header as caption, text, and a bar of Steps steps at Position. The values are
    /// kept while it is hidden; the window appears on Show. Updates from another thread reach the window
    /// through its own thread.
    /// </summary>
    public class REXProgress : IREXProgress
    {
        private int _steps, _position;
        private string _text = "", _header = "";
        private ProgressForm _form;

        public int Steps
        {
            get => _steps;
            set { _steps = Math.Max(0, value); _position = Math.Min(_position, _steps); Refresh(); }
        }

        public int Position
        {
            get => _position;
            set { _position = Math.Max(0, Math.Min(value, _steps)); Refresh(); }
        }

        public string Text
        {
            get => _text;
            set { _text = value ?? ""; Refresh(); }
        }

        public string Header
        {
            get => _header;
            set { _header = value ?? ""; Refresh(); }
        }

        /// <summary>Advances the bar one step, not beyond its end.</summary>
        public void Step()
        {
            if (_position < _steps)
                _position++;
            Refresh();
        }

        public void Show(IWin32Window owner)
        {
            if (_form == null || _form.IsDisposed)
                _form = new ProgressForm();
            Refresh();
            if (!_form.Visible)
            {
                if (owner != null && owner.Handle != IntPtr.Zero)
                    _form.Show(owner);
                else
                    _form.Show();
            }
        }

        public void Hide()
        {
            if (_form != null && !_form.IsDisposed)
                OnFormThread(() => _form.Hide());
        }

        private void Refresh()
        {
            if (_form != null && !_form.IsDisposed)
                OnFormThread(() => _form.Set(_header, _text, _steps, _position));
        }

        private void OnFormThread(Action action)
        {
            if (_form.InvokeRequired)
                _form.BeginInvoke(action);
            else
                action();
        }

        private class ProgressForm : Form
        {
            private readonly Label _label = new Label { Dock = DockStyle.Top, Height = 40, AutoEllipsis = true };
            private readonly ProgressBar _bar = new ProgressBar { Dock = DockStyle.Bottom, Height = 24 };

            internal ProgressForm()
            {
                FormBorderStyle = FormBorderStyle.FixedDialog;
                ControlBox = false;
                ShowInTaskbar = false;
                StartPosition = FormStartPosition.CenterScreen;
                ClientSize = new Size(420, 76);
                Padding = new Padding(8);
                Controls.Add(_label);
                Controls.Add(_bar);
            }

            internal void Set(string header, string text, int steps, int position)
            {
                Text = header;
                _label.Text = text;
                _bar.Maximum = Math.Max(steps, 1);
                _bar.Value = Math.Min(position, _bar.Maximum);
                _label.Refresh();
                _bar.Refresh();
            }
        }
    }

    public interface IREXSystemErrors3
    {
        /// <summary>A new, empty list of the same kind.</summary>
        IREXSystemErrors3 CreateNewInstance();

        void AddError(string message, string description, object elementId, REXErrorLevel level);
        void Clear();
        int Count { get; }
        void Show(bool modal, IWin32Window owner);
    }

    /// <summary>Messages gathered during a run, shown together at its end in a list window.</summary>
    public class REXSystemErrors : IREXSystemErrors3
    {
        private readonly List<(string Message, object ElementId, REXErrorLevel Level)> _entries = new List<(string, object, REXErrorLevel)>();

        public int Count => _entries.Count;

        public IREXSystemErrors3 CreateNewInstance() => new REXSystemErrors();

        public void AddError(string message, string description, object elementId, REXErrorLevel level) =>
            _entries.Add((message ?? "", elementId, level));

        public void Clear() => _entries.Clear();

        /// <summary>Lists the entries (nothing to show when there are none).</summary>
        public void Show(bool modal, IWin32Window owner)
        {
            if (_entries.Count == 0)
                return;
            var form = new Form
            {
                Text = _entries.Any(e => e.Level == REXErrorLevel.REXLevelError) ? "Errors" : _entries.Any(e => e.Level == REXErrorLevel.REXLevelWarning) ? "Warnings" : "Messages",
                ClientSize = new Size(640, 320),
                StartPosition = FormStartPosition.CenterScreen,
                ShowInTaskbar = false,
            };
            var list = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true };
            list.Columns.Add("Level", 80);
            list.Columns.Add("Message", 460);
            list.Columns.Add("Element", 80);
            foreach (var e in _entries)
                list.Items.Add(new ListViewItem(new[] { e.Level.ToString().Replace("REXLevel", ""), e.Message, Convert.ToString(e.ElementId) }));
            var ok = new Button { Text = "OK", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
            form.Controls.Add(list);
            form.Controls.Add(ok);
            form.AcceptButton = ok;
            if (modal)
                form.ShowDialog(owner != null && owner.Handle != IntPtr.Zero ? owner : null);
            else if (owner != null && owner.Handle != IntPtr.Zero)
                form.Show(owner);
            else
                form.Show();
        }
    }
}
