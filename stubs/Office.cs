// Stand-in for Office's command bars (Microsoft.Office.Core) as the VBA editor shows them: bars
// hold controls in order; a button's Execute is the user's (or the host's) click, which reaches the
// editor's click events. Only the members the project calls are here.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Core
{
    public enum MsoControlType { msoControlButton = 1, msoControlDropdown = 3, msoControlComboBox = 4, msoControlPopup = 10 }
    public enum MsoBarPosition { msoBarTop = 1, msoBarPopup = 5 }
    public enum MsoBarProtection { msoBarNoCustomize = 1 }
    public enum MsoButtonStyle { msoButtonIconAndCaption = 3 }
    public enum MsoBarType { msoBarTypeNormal = 0, msoBarTypeMenuBar = 1, msoBarTypePopup = 2 }

    public delegate void _CommandBarButtonEvents_ClickEventHandler(CommandBarButton Ctrl, ref bool CancelDefault);

    public class CommandBars
    {
        readonly List<CommandBar> bars = new List<CommandBar>();

        public CommandBar ActiveMenuBar => bars.FirstOrDefault(b => b.Type == MsoBarType.msoBarTypeMenuBar);

        public CommandBar this[object Index] => Index is string name
            ? bars.FirstOrDefault(b => b.Name == name) ?? throw new ArgumentException("Invalid procedure call or argument")
            : bars[Convert.ToInt32(Index) - 1];

        /// <summary>An argument left out, as Type.Missing or null.</summary>
        internal static object Given(object argument) => argument is System.Reflection.Missing ? null : argument;

        public CommandBar Add(object Name = null, object Position = null, object MenuBar = null, object Temporary = null)
        {
            Name = Given(Name); Position = Given(Position); MenuBar = Given(MenuBar);
            var bar = new CommandBar(this, Convert.ToString(Name),
                Position is MsoBarPosition p && p == MsoBarPosition.msoBarPopup ? MsoBarType.msoBarTypePopup
                : MenuBar is bool m && m ? MsoBarType.msoBarTypeMenuBar : MsoBarType.msoBarTypeNormal);
            bars.Add(bar);
            return bar;
        }

        internal void Remove(CommandBar bar) => bars.Remove(bar);

        IEnumerable<CommandBarControl> AllControls() => bars.SelectMany(b => b.Controls.All());

        /// <summary>Recursive false looks only at the controls that stand on a bar.</summary>
        public CommandBarControl FindControl(object Type = null, object Id = null, object Tag = null, object Visible = null, object Recursive = null)
            => FindControls(Type, Id, Tag, Visible)?.Cast<CommandBarControl>()
                .FirstOrDefault(c => Given(Recursive) is bool r && r || bars.Contains(c.Parent));

        /// <summary>The controls of every bar with the given tag (and type, id); null when none.</summary>
        public CommandBarControls FindControls(object Type = null, object Id = null, object Tag = null, object Visible = null)
        {
            Type = Given(Type); Id = Given(Id); Tag = Given(Tag); Visible = Given(Visible);
            var found = AllControls().Where(c => (Tag == null || c.Tag == Convert.ToString(Tag))
                && (Type == null || c.Type == (MsoControlType)Convert.ToInt32(Type))
                && (Id == null || c.Id == Convert.ToInt32(Id))
                && (Visible == null || !Convert.ToBoolean(Visible) || c.Visible)).ToList();
            return found.Count == 0 ? null : new CommandBarControls(null, found);
        }
    }

    public class CommandBar
    {
        internal CommandBar(CommandBars parent, string name, MsoBarType type)
        {
            Parent = parent;
            Name = name;
            Type = type;
            Controls = new CommandBarControls(this, new List<CommandBarControl>());
        }

        public CommandBars Parent { get; }
        public string Name { get; set; }
        public MsoBarType Type { get; }
        public bool Visible { get; set; } = true;
        public MsoBarProtection Protection { get; set; }
        public CommandBarControls Controls { get; }

        public void Delete() => Parent.Remove(this);
    }

    public class CommandBarControls : IEnumerable
    {
        readonly List<CommandBarControl> list;
        internal CommandBarControls(CommandBar parent, List<CommandBarControl> list) { Parent = parent; this.list = list; }

        public CommandBar Parent { get; }
        public int Count => list.Count;

        public CommandBarControl this[object Index] => Index is string caption
            ? list.FirstOrDefault(c => c.Caption == caption) ?? throw new ArgumentException("Invalid procedure call or argument")
            : list[Convert.ToInt32(Index) - 1];

        /// <summary>Adds a control of the type before the 1-based position Before, else at the end.</summary>
        public CommandBarControl Add(object Type = null, object Id = null, object Parameter = null, object Before = null, object Temporary = null)
        {
            Type = CommandBars.Given(Type); Id = CommandBars.Given(Id); Parameter = CommandBars.Given(Parameter); Before = CommandBars.Given(Before);
            var type = Type == null ? MsoControlType.msoControlButton : (MsoControlType)Convert.ToInt32(Type);
            CommandBarControl control;
            switch (type)
            {
                case MsoControlType.msoControlPopup: control = new CommandBarPopup(Parent.Parent); break;
                case MsoControlType.msoControlComboBox:
                case MsoControlType.msoControlDropdown: control = new CommandBarComboBox(); break;
                default: control = new CommandBarButton(); break;
            }
            control.Type = type;
            control.Id = Id == null ? 1 : Convert.ToInt32(Id);
            control.Parameter = Convert.ToString(Parameter);
            control.Parent = Parent;
            int at = Before == null ? list.Count : Math.Min(Math.Max(Convert.ToInt32(Before) - 1, 0), list.Count);
            list.Insert(at, control);
            return control;
        }

        internal void Remove(CommandBarControl control) => list.Remove(control);

        internal IEnumerable<CommandBarControl> All() => list.SelectMany(c => new[] { c }.Concat(c is CommandBarPopup p ? p.Controls.All() : Enumerable.Empty<CommandBarControl>()));

        public IEnumerator GetEnumerator() => list.ToList().GetEnumerator();
    }

    public class CommandBarControl
    {
        public MsoControlType Type { get; internal set; }
        public int Id { get; internal set; }
        public string Caption { get; set; } = "";
        public string Tag { get; set; } = "";
        public string Parameter { get; set; } = "";
        public string TooltipText { get; set; } = "";
        public bool Visible { get; set; } = true;
        public bool Enabled { get; set; } = true;
        public CommandBar Parent { get; internal set; }

        public void Delete() => Parent.Controls.Remove(this);
    }

    public class CommandBarButton : CommandBarControl
    {
        public int FaceId { get; set; }
        public MsoButtonStyle Style { get; set; }

        /// <summary>What the host does when the user clicks the button.</summary>
        public void Execute() => Clicked?.Invoke(this);

        /// <summary>The host's own notice of a click, for the editor's event sources.</summary>
        internal event Action<CommandBarControl> Clicked;
    }

    public class CommandBarPopup : CommandBarControl
    {
        internal CommandBarPopup(CommandBars bars)
        {
            CommandBar = new CommandBar(bars, "", MsoBarType.msoBarTypePopup);
        }

        public CommandBar CommandBar { get; }
        public CommandBarControls Controls => CommandBar.Controls;
    }

    public class CommandBarComboBox : CommandBarControl
    {
        readonly List<string> items = new List<string>();
        public int ListCount => items.Count;
        public int ListIndex { get; set; }

        public string this[int Index]
        {
            get => items[Index - 1];
            set => items[Index - 1] = value;
        }

    }
}
