// Replacement of the extension framework's content mapper (REX.ContentGenerator.Common): the dialog that maps unknown sections to known ones.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.REX.Framework;
using REX.ContentGenerator.Converters;
using REX.ContentGenerator.Families;

namespace REX.ContentGenerator.Families
{
    /// <summary>The name of a family and nothing more.</summary>
    public class REXFamilyDescription
    {
        private readonly string _name;

        public REXFamilyDescription(string name)
        {
            _name = name ?? "";
        }

        public string GetName() => _name;
    }

    /// <summary>A section known by its name only (a label of the analysis host, a section to map).</summary>
    public class REXFamilyType_Label : REXFamilyType
    {
        public REXFamilyType_Label(ECategoryType category, string name)
        {
            Category = category;
            TypeName = name ?? "";
            Description = new REXFamilyDescription(TypeName);
        }

        internal ECategoryType Category { get; }
    }

    /// <summary>A section database.</summary>
    public class REXDBDescription
    {
        public REXDBDescription(string dbName)
        {
            DBName = dbName ?? "";
        }

        public string DBName { get; }
    }
}

namespace REX.ContentGenerator.Common
{
    public class REXMapSectionSettings
    {
        /// <summary>The databases whose sections are offered as targets.</summary>
        public List<string> Databases { get; set; } = new List<string>();

        public bool Visible { get; set; }

        /// <summary>The sections to map.</summary>
        public List<REXFamilyType> Elements { get; } = new List<REXFamilyType>();
    }

    public class REXMapDialogSettings
    {
        public bool Menu { get; set; }

        /// <summary>When set, the dialog is left with OK only once every section is mapped.</summary>
        public bool CheckIfAllMappedBeforeLeave { get; set; }

        public REXMapSectionSettings SectionSettings { get; } = new REXMapSectionSettings();
    }

    /// <summary>
    /// Maps the sections of DialogSettings.SectionSettings.Elements to targets: the labels added and
    /// the sections of the databases listed. The dialog pre-selects the target of the same name (case,
    /// spaces and underscores ignored); what the user confirms with OK is kept for GetMapElement.
    /// </summary>
    public class ContentMapper
    {
        private readonly List<REXFamilyType> _labels = new List<REXFamilyType>();
        private readonly Dictionary<string, REXFamilyType> _map = new Dictionary<string, REXFamilyType>();

        public REXMapDialogSettings DialogSettings { get; } = new REXMapDialogSettings();

        private REXFamilyConverter _converter;

        public void SetREXConverter(REXFamilyConverter converter) => _converter = converter;

        public void AddLabel(REXFamilyType label)
        {
            if (label != null)
                _labels.Add(label);
        }

        /// <summary>What can be mapped to: the labels, then the sections of the databases listed.</summary>
        private List<REXFamilyType> Targets()
        {
            var targets = new List<REXFamilyType>(_labels);
            if (_converter != null)
                foreach (string db in DialogSettings.SectionSettings.Databases ?? new List<string>())
                    targets.AddRange(_converter.GetDBSections(db));
            return targets;
        }

        /// <summary>The target a section was mapped to; null when it was not.</summary>
        public REXFamilyType GetMapElement(REXFamilyType element, ECategoryType category) =>
            element != null && _map.TryGetValue(Key(element, category), out REXFamilyType target) ? target : null;

        /// <summary>Sets a mapping as the dialog does (null removes it).</summary>
        private void SetMapElement(REXFamilyType element, REXFamilyType target)
        {
            string key = Key(element, CategoryOf(element));
            if (target == null)
                _map.Remove(key);
            else
                _map[key] = target;
        }

        /// <summary>Shows the mapping dialog; true when it was left with OK (or there is nothing to map).</summary>
        public bool LaunchMapDialog(REXContext context)
        {
            List<REXFamilyType> elements = DialogSettings.SectionSettings.Elements;
            if (elements.Count == 0)
                return true;
            List<REXFamilyType> targets = Targets();
            using (var dialog = new ContentMapperDialog(elements, targets, DialogSettings.CheckIfAllMappedBeforeLeave))
            {
                object parent = null;
                context?.Control.References.TryGetValue("REX_Parent", out parent);
                IntPtr handle = parent is IntPtr h ? h : (parent as IWin32Window)?.Handle ?? IntPtr.Zero;
                DialogResult result = handle != IntPtr.Zero ? dialog.ShowDialog(new Owner(handle)) : dialog.ShowDialog();
                if (result != DialogResult.OK)
                    return false;
                for (int i = 0; i < elements.Count; i++)
                    SetMapElement(elements[i], dialog.Chosen(i));
                return true;
            }
        }

        internal static string Name(REXFamilyType family) =>
            (family?.Description as REXFamilyDescription)?.GetName() ?? (family?.Description as REXSectionDBDescription)?.GetName() ?? family?.TypeName ?? "";

        private static ECategoryType CategoryOf(REXFamilyType family) => family is REXFamilyType_Label l ? l.Category : family.CategoryType;

        private static string Key(REXFamilyType family, ECategoryType category) => category + "|" + Name(family);

        private class Owner : IWin32Window
        {
            internal Owner(IntPtr handle)
            {
                Handle = handle;
            }

            public IntPtr Handle { get; }
        }
    }

    /// <summary>One row per section to map: its name and a list of the targets (the first entry, empty, leaves it unmapped).</summary>
    public class ContentMapperDialog : Form
    {
        private readonly List<REXFamilyType> _targets;
        private readonly bool _allMapped;

        public ContentMapperDialog(IList<REXFamilyType> elements, List<REXFamilyType> targets, bool allMappedBeforeLeave)
        {
            _targets = targets;
            _allMapped = allMappedBeforeLeave;
            Name = nameof(ContentMapperDialog);
            Text = "Section mapping";
            FormBorderStyle = FormBorderStyle.Sizable;
            StartPosition = FormStartPosition.CenterScreen;
            ShowInTaskbar = false;
            ClientSize = new Size(480, Math.Min(560, 80 + 30 * elements.Count));

            var table = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, AutoScroll = true, Padding = new Padding(8) };
            table.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 45));
            table.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 55));
            string[] names = new[] { "" }.Concat(targets.Select(ContentMapper.Name)).ToArray();
            for (int i = 0; i < elements.Count; i++)
            {
                string name = ContentMapper.Name(elements[i]);
                var box = new ComboBox { Name = "Map" + i, DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Fill };
                box.Items.AddRange(names);
                int same = targets.FindIndex(t => REXFamilyConverter.Key(ContentMapper.Name(t)) == REXFamilyConverter.Key(name));
                box.SelectedIndex = same + 1;
                _boxes.Add(box);
                table.Controls.Add(new Label { Text = name, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft }, 0, i);
                table.Controls.Add(box, 1, i);
            }

            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 40, Padding = new Padding(4) };
            var cancel = new Button { Name = "ButtonCancel", Text = "Cancel", DialogResult = DialogResult.Cancel };
            var ok = new Button { Name = "ButtonOK", Text = "OK" };
            ok.Click += (s, e) => Accept();
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            Controls.Add(table);
            Controls.Add(buttons);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        /// <summary>The list of targets of each section, in order.</summary>
        private readonly List<ComboBox> _boxes = new List<ComboBox>();

        /// <summary>The target chosen for a section; null when none.</summary>
        internal REXFamilyType Chosen(int index) => _boxes[index].SelectedIndex > 0 ? _targets[_boxes[index].SelectedIndex - 1] : null;

        private void Accept()
        {
            if (_allMapped && _boxes.Any(b => b.SelectedIndex <= 0))
            {
                MessageBox.Show(this, "Map every section before leaving.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            DialogResult = DialogResult.OK;
        }
    }
}
