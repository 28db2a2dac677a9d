// Stand-in for CubicOrange.Windows.Forms.ActiveDirectory's directory object picker, for a machine that no domain serves.
// There is no directory to browse, so the dialog says so and, where the caller allows user-entered names
// (Locations.UserEntered), takes a typed name; such an object has no fetched attribute values (no SID), as no directory
// resolves it.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace CubicOrange.Windows.Forms.ActiveDirectory
{
    /// <summary>
    /// Unlike the library, which opens the Windows object picker over the directory, RunDialog in
    /// this stub shows a small form and accepts a typed name only when AllowedLocations includes
    /// UserEntered.
    /// </summary>
    [Flags]
    public enum ObjectTypes { None = 0, Users = 1, Groups = 2, Computers = 4, Contacts = 8, BuiltInGroups = 16, WellKnownPrincipals = 32, All = 63 }

    [Flags]
    public enum Locations
    {
        None = 0, LocalComputer = 1, JoinedDomain = 2, EnterpriseDomain = 4, GlobalCatalog = 8, ExternalDomain = 16, Workgroup = 32,
        UserEntered = 64, All = 127
    }

    public enum ADsPathsProviders { Default = 0, WinNT = 1, LDAP = 2, GC = 4 }

    public class DirectoryObject
    {
        public DirectoryObject(string name, string path, string schemaClassName, string upn, object[] fetchedAttributes)
        {
            Name = name; Path = path; SchemaClassName = schemaClassName; Upn = upn; FetchedAttributes = fetchedAttributes;
        }
        public string Name { get; }
        public string Path { get; }
        public string SchemaClassName { get; }
        public string Upn { get; }
        /// <summary>One value per name in AttributesToFetch, in that order.</summary>
        public object[] FetchedAttributes { get; }
    }

    public class DirectoryObjectPickerDialog : CommonDialog
    {
        public List<string> AttributesToFetch { get; } = new List<string>();
        public ObjectTypes AllowedObjectTypes { get; set; } = ObjectTypes.All;
        public ObjectTypes DefaultObjectTypes { get; set; } = ObjectTypes.All;
        public Locations AllowedLocations { get; set; } = Locations.All;
        public Locations DefaultLocations { get; set; } = Locations.None;
        public bool MultiSelect { get; set; }
        public ADsPathsProviders Providers { get; set; }
        public DirectoryObject[] SelectedObjects { get; private set; } = new DirectoryObject[0];

        public override void Reset()
        {
            AttributesToFetch.Clear();
            SelectedObjects = new DirectoryObject[0];
        }

        protected override bool RunDialog(IntPtr hwndOwner)
        {
            bool typed = (AllowedLocations & Locations.UserEntered) != 0;
            using (var f = new Form { Text = "Select Object", FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false,
                                      StartPosition = FormStartPosition.CenterParent, ClientSize = new Size(360, 130), ShowInTaskbar = false })
            {
                var info = new Label { Text = "No directory serves this computer." + (typed ? " Enter the object name:" : ""), Location = new Point(10, 10), Size = new Size(340, 34) };
                var name = new TextBox { Location = new Point(10, 50), Size = new Size(340, 20), Enabled = typed };
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(194, 92), Enabled = false };
                var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(275, 92) };
                name.TextChanged += (s, e) => ok.Enabled = name.Text.Trim().Length > 0;
                f.Controls.AddRange(new Control[] { info, name, ok, cancel });
                f.AcceptButton = ok; f.CancelButton = cancel;
                if (f.ShowDialog(hwndOwner == IntPtr.Zero ? null : Control.FromHandle(hwndOwner)) != DialogResult.OK) return false;
                var n = name.Text.Trim();
                var type = (DefaultObjectTypes & ObjectTypes.Users) != 0 || (AllowedObjectTypes & ObjectTypes.Users) != 0 ? "user" : "group";
                // The stub builds a WinNT path from the typed name and picks "user" or "group"
                // from the Users flags. It leaves every fetched attribute null, since no directory
                // looks the name up.
                SelectedObjects = new[] { new DirectoryObject(n, "WinNT://" + n, type, null, new object[AttributesToFetch.Count]) };
                return true;
            }
        }
    }
}
