// Stand-in for the analysis host's groups (named element lists per element type) and group objects (elements joined to act as one).
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    /// <summary>A named list of elements of one type, with a number.</summary>
    public partial class RobotGroup
    {
        public IRobotObjectType Type { get; internal set; }
        public int Number { get; internal set; }
        public string Name { get; internal set; } = "";

        /// <summary>The elements as selection text ("1 2 5to8").</summary>
        public string SelList { get; internal set; } = "";
    }

    /// <summary>The groups, per element type in order of creation, 1-based.</summary>
    public partial class RobotGroupServer
    {
        private List<RobotGroup> _groups = new List<RobotGroup>();

        private List<RobotGroup> OfType(IRobotObjectType type) => _groups.Where(g => g.Type == type).ToList();

        public int GetCount(IRobotObjectType type) => OfType(type).Count;

        public RobotGroup Get(IRobotObjectType type, int index)
        {
            List<RobotGroup> groups = OfType(type);
            return index >= 1 && index <= groups.Count ? groups[index - 1] : null;
        }

        /// <summary>Adds a group of the elements of a selection text (normalised, e.g. "1 2 3" becomes "1to3").</summary>
        public void Create(IRobotObjectType type, string name, string elements, int number)
        {
            var selection = new RobotSelection(type);
            selection.FromText(elements);
            _groups.Add(new RobotGroup { Type = type, Number = number, Name = name, SelList = selection.ToText() });
        }

        public void Delete(IRobotObjectType type, int index)
        {
            RobotGroup group = Get(type, index);
            if (group != null)
                _groups.Remove(group);
        }
    }

    /// <summary>Elements joined into a group object, with a key and a condition text.</summary>
    public partial class RobotGroupObject
    {
        public int Number { get; internal set; }
        public string Key { get; internal set; } = "";
        public string Condition { get; internal set; } = "";
        public string Selection { get; internal set; } = "";
    }

    /// <summary>The group objects by number; an element is in one group object at most.</summary>
    public partial class RobotGroupObjectServer
    {
        private List<RobotGroupObject> _groups = new List<RobotGroupObject>();

        /// <summary>
        /// Joins the elements (bars and objects) of a selection text into a new group object. With takeOver the elements
        /// leave the group objects they were in (which go when emptied); without, elements already grouped stay where
        /// they are and are not added.
        /// </summary>
        /// <returns>The number of the new group object, 0 when no element is left to group.</returns>
        public int GroupGiven(string elements, string key, string condition, bool takeOver)
        {
            List<int> numbers = Numbers(elements);
            foreach (RobotGroupObject group in _groups.ToList())
            {
                List<int> members = Numbers(group.Selection);
                if (takeOver)
                {
                    group.Selection = Text(members.Except(numbers));
                    if (group.Selection == "")
                        _groups.Remove(group);
                }
                else
                    numbers = numbers.Except(members).ToList();
            }
            if (numbers.Count == 0)
                return 0;
            int number = _groups.Select(g => g.Number).DefaultIfEmpty(0).Max() + 1;
            _groups.Add(new RobotGroupObject { Number = number, Key = key ?? "", Condition = condition ?? "", Selection = Text(numbers) });
            return number;
        }

        private static List<int> Numbers(string text)
        {
            var selection = new RobotSelection(IRobotObjectType.I_OT_OBJECT);
            selection.FromText(text);
            return Enumerable.Range(1, selection.Count).Select(selection.Get).ToList();
        }

        private static string Text(IEnumerable<int> numbers)
        {
            var selection = new RobotSelection(IRobotObjectType.I_OT_OBJECT);
            foreach (int n in numbers)
                selection.AddOne(n);
            return selection.ToText();
        }

        /// <returns>The lowest group object number, 0 when there is none.</returns>
        public int FindFirst() => _groups.Select(g => g.Number).DefaultIfEmpty(0).Min();

        /// <returns>The next higher group object number, 0 when there is none.</returns>
        public int FindNext(int number) => _groups.Select(g => g.Number).Where(n => n > number).DefaultIfEmpty(0).Min();

        public void GetContents(int number, ref string key, ref string condition, ref string elements)
        {
            RobotGroupObject group = _groups.FirstOrDefault(g => g.Number == number);
            key = group?.Key ?? "";
            condition = group?.Condition ?? "";
            elements = group?.Selection ?? "";
        }

        /// <summary>Dissolves a group object; its elements stay.</summary>
        public void Explode(int number) => _groups.RemoveAll(g => g.Number == number);
    }
}
