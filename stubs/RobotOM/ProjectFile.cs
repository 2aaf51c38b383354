// Stand-in for the analysis host's project file (what Project.Open/SaveAs read and write): a plain XML snapshot.
//
// Format of the project file (root element <RobotProject version="1">):
//   <Preferences t="RobotProjectPreferences" .../>  project preferences (active section databases, mesh settings,
//                                                   units, design codes, default materials, calculation settings)
//   <Structure t="RobotStructure" .../>             the whole structure, with the project's axis grids, backgrounds,
//                                                   design components, connections, groups and results
// Every object is an element whose name is the field that holds it and whose attribute t names its class
// (RobotNode, RobotBar, RobotObjObject, RobotLabel, RobotSimpleCase, RobotLoadRecordInContour, ...).
// Fields of simple type (numbers, text, enums by name, booleans) are attributes of that element; numbers use the
// invariant culture. A list is an element with one child per item (<v>text</v> for simple items, <i t=".."> for
// objects); a dictionary is an element with <e k=".." v=".."/> children. Fields left out get their defaults.
// Example:
//   <Structure t="RobotStructure" Type="I_PT_BUILDING" _lastUniqueId="12">
//     <Nodes t="RobotNodeServer"><_nodes><i t="RobotNode" Number="1" X="0" Y="0" Z="0"><_labels>
//       <e k="I_LT_SUPPORT" v="Fixed"/></_labels></i></_nodes></Nodes> ...
//   </Structure>
//
// Results (there is no solver; a project's results are written in its file): <Results t="RobotResultServer"> in the
// structure holds <_records>, one <i t="RobotResultRecord"> per result point, with the attributes
//   Kind="Bar" Element=bar number, Position=relative place along the bar (0 start, 1 end)
//   Kind="Node" Element=node number
//   Kind="Panel" Element=panel (object) number, Node=number of the structure node the values are at
//   Case=case number, 0 for values of no case (required reinforcement)
// and a child <Values> of <e k="result id" v="value"/> (SI units). The result ids are listed on RobotResultServer: e.g.
// 165-170 bar forces, 109-114 reactions, 141-146 node displacements, 492-503 panel forces and moments, 581-584 panel
// required reinforcement, 919/920 bar required reinforcement. Bar queries interpolate linearly between a bar's points.
// Example, a bar with its axial force at both ends in case 1 and a support reaction:
//   <Results t="RobotResultServer"><_records>
//     <i t="RobotResultRecord" Kind="Bar" Element="1" Case="1" Position="0"><Values><e k="165" v="-12000"/></Values></i>
//     <i t="RobotResultRecord" Kind="Bar" Element="1" Case="1" Position="1"><Values><e k="165" v="-11000"/></Values></i>
//     <i t="RobotResultRecord" Kind="Node" Element="1" Case="1"><Values><e k="111" v="23000"/></Values></i>
//   </_records></Results>
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Xml.Linq;

namespace RobotOM
{
    internal static class ProjectFile
    {
        internal static void Save(string path, RobotProjectPreferences preferences, RobotStructure structure)
        {
            new XDocument(new XElement("RobotProject", new XAttribute("version", 1),
                Write("Preferences", preferences), Write("Structure", structure))).Save(path);
        }

        internal static void Load(string path, out RobotProjectPreferences preferences, out RobotStructure structure)
        {
            XElement root = XDocument.Load(path).Root;
            if (root == null || root.Name != "RobotProject")
                throw new FormatException("Not a project file: " + path);
            preferences = (RobotProjectPreferences)Read(root.Element("Preferences"), typeof(RobotProjectPreferences));
            structure = (RobotStructure)Read(root.Element("Structure"), typeof(RobotStructure));
            structure.Attach();
        }

        /// <summary>A detached deep copy (fields marked NonSerialized are not copied).</summary>
        internal static T Copy<T>(T o) where T : class => o == null ? null : (T)Read(Write("c", o), o.GetType());

        internal static XElement Write(string name, object o)
        {
            var e = new XElement(name, new XAttribute("t", o.GetType().Name));
            foreach (FieldInfo f in Fields(o.GetType()))
            {
                object v = f.GetValue(o);
                if (v == null)
                    continue;
                string n = FieldName(f);
                if (IsSimple(v.GetType()))
                    e.SetAttributeValue(n, ToText(v));
                else if (v is IDictionary d)
                {
                    var c = new XElement(n);
                    foreach (DictionaryEntry de in d)
                        c.Add(new XElement("e", new XAttribute("k", ToText(de.Key)), new XAttribute("v", ToText(de.Value))));
                    e.Add(c);
                }
                else if (v is IList l)
                {
                    var c = new XElement(n);
                    foreach (object x in l)
                        c.Add(IsSimple(x.GetType()) ? new XElement("v", ToText(x)) : Write("i", x));
                    e.Add(c);
                }
                else
                    e.Add(Write(n, v));
            }
            return e;
        }

        internal static object Read(XElement e, Type declared)
        {
            Type t = typeof(ProjectFile).Assembly.GetType(typeof(ProjectFile).Namespace + "." + (string)e.Attribute("t")) ?? declared;
            object o = Activator.CreateInstance(t, true);
            foreach (FieldInfo f in Fields(t))
            {
                string n = FieldName(f);
                Type ft = f.FieldType;
                if (IsSimple(ft))
                {
                    XAttribute a = e.Attribute(n);
                    if (a != null)
                        f.SetValue(o, FromText(a.Value, ft));
                    continue;
                }
                XElement c = e.Element(n);
                if (c == null)
                    continue;
                if (typeof(IDictionary).IsAssignableFrom(ft))
                {
                    var d = (IDictionary)Activator.CreateInstance(ft);
                    Type[] ga = ft.GetGenericArguments();
                    foreach (XElement x in c.Elements())
                        d[FromText((string)x.Attribute("k"), ga[0])] = FromText((string)x.Attribute("v"), ga[1]);
                    f.SetValue(o, d);
                }
                else if (typeof(IList).IsAssignableFrom(ft))
                {
                    var l = (IList)Activator.CreateInstance(ft);
                    Type it = ft.GetGenericArguments()[0];
                    foreach (XElement x in c.Elements())
                        l.Add(IsSimple(it) ? FromText(x.Value, it) : Read(x, it));
                    f.SetValue(o, l);
                }
                else
                    f.SetValue(o, Read(c, ft));
            }
            return o;
        }

        private static IEnumerable<FieldInfo> Fields(Type t)
        {
            for (; t != null && t != typeof(object); t = t.BaseType)
                foreach (FieldInfo f in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                    if (!f.IsNotSerialized)
                        yield return f;
        }

        // auto-property backing fields are named "<Name>k__BackingField"
        private static string FieldName(FieldInfo f) => f.Name[0] == '<' ? f.Name.Substring(1, f.Name.IndexOf('>') - 1) : f.Name;

        private static bool IsSimple(Type t) => t.IsPrimitive || t.IsEnum || t == typeof(string);

        private static string ToText(object v)
        {
            if (v is double d)
                return d.ToString("R", CultureInfo.InvariantCulture);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        private static object FromText(string s, Type t)
        {
            if (t.IsEnum)
                return Enum.Parse(t, s);
            return Convert.ChangeType(s, t, CultureInfo.InvariantCulture);
        }
    }
}
