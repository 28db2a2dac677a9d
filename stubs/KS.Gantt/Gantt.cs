// Stand-in for the KS.Gantt planner library (KS.Gantt.dll). The planner model is real: tasks and
// groups in a tree, dependencies, resources with skills and hourly costs, works, scheduling of
// dates and work hours, the project's cost and an XML form of the whole plan. The chart control
// itself is a plain Windows Forms control: it lists the rows and draws a bar for each, nothing more.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace KS.Gantt
{
    public enum GanttItemType { Task = 0, Group = 1 }

    public class Gantt : Control
    {
        /// <summary>Working hours in a day of task duration: work = units x days x hours.</summary>
        public const double HoursPerDay = 8.0;

        public enum ViewModes { Standard = 0, Tasks = 1 }

        public Gantt()
        {
            Tasks = new TaskCollection(this);
            Groups = new GroupCollection(this);
            Resources = new ResourceCollection(this);
            Skills = new ItemList<SkillItem>();
            DoubleBuffered = true;
        }

        public TaskCollection Tasks { get; }
        public GroupCollection Groups { get; }
        public ResourceCollection Resources { get; }
        public ItemList<SkillItem> Skills { get; }
        public ViewModes ViewMode { get; set; } = ViewModes.Standard;
        public TaskItem.TaskTypes DefaultTaskType { get; set; } = TaskItem.TaskTypes.Normal;

        internal IEnumerable<GanttItem> AllItems => Groups.Cast<GanttItem>().Concat(Tasks).OrderBy(i => i.Order);

        /// <summary>The earliest start of all items; Date.MaxValue when the plan is empty.</summary>
        public DateTime MinDate => AllItems.Select(i => i.StartDate).DefaultIfEmpty(DateTime.MaxValue).Min();

        /// <summary>The latest end of all items; Date.MinValue when the plan is empty.</summary>
        public DateTime MaxDate => AllItems.Select(i => i.EndDate).DefaultIfEmpty(DateTime.MinValue).Max();

        /// <summary>The cost of every task: for each assigned resource, units x hours x cost per hour.</summary>
        public double CalcProjectCost => Tasks.Sum(t => t.Cost);

        /// <summary>The rows as shown: top-level items in order, each group followed by its children while it is expanded.</summary>
        internal List<GanttItem> VisibleRows()
        {
            var rows = new List<GanttItem>();
            void AddRows(GanttItem item)
            {
                rows.Add(item);
                if (item is GroupItem g && g.IsExpanded)
                    foreach (GanttItem child in g.ChildItems.OrderBy(c => c.Order)) AddRows(child);
            }
            foreach (GanttItem item in AllItems.Where(i => i.ParentItem == null)) AddRows(item);
            return rows;
        }

        public GanttItem ItemByRowIndex(int rowIndex)
        {
            List<GanttItem> rows = VisibleRows();
            return rowIndex >= 0 && rowIndex < rows.Count ? rows[rowIndex] : null;
        }

        public void ExpandAll()
        {
            foreach (GroupItem g in Groups) g.IsExpanded = true;
            Invalidate();
        }

        /// <summary>Renumbers the rows in tree order: each group right before its children.</summary>
        public void AutoArrangeRows()
        {
            int order = 0;
            void Number(GanttItem item)
            {
                item.Order = order++;
                if (item is GroupItem g)
                    foreach (GanttItem child in g.ChildItems.OrderBy(c => c.Order).ToList()) Number(child);
            }
            foreach (GanttItem item in AllItems.Where(i => i.ParentItem == null).ToList()) Number(item);
            Invalidate();
        }

        /// <summary>Moves every task after its predecessors (keeping its duration) until all dependencies hold, then fits the groups to their children.</summary>
        public void AutoMoveItems()
        {
            for (int pass = 0; pass <= Tasks.Count; pass++)
            {
                bool moved = false;
                foreach (TaskItem task in Tasks)
                    moved |= task.ApplyDependencies();
                if (!moved) break;
            }
            foreach (GroupItem g in Groups.Where(g => g.ParentItem == null)) g.FitToChildren();
            Invalidate();
        }

        internal void Detach(GanttItem item)
        {
            item.ParentItem?.ChildItems.Remove(item);
            item.ParentItem = null;
            if (item is GroupItem g)
                foreach (GanttItem child in g.ChildItems.ToList()) child.ParentItem = null;
            if (item is TaskItem t)
                foreach (TaskItem other in Tasks) other.Dependencies.RemoveAll(d => d.Task == t);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            List<GanttItem> rows = VisibleRows();
            if (rows.Count == 0) return;
            DateTime min = MinDate, max = MaxDate;
            double span = Math.Max((max - min).TotalDays, 1);
            int rowHeight = Font.Height + 6, textWidth = Math.Min(200, Width / 3);
            for (int i = 0; i < rows.Count; i++)
            {
                GanttItem item = rows[i];
                int y = i * rowHeight;
                e.Graphics.DrawString(item.Text ?? item.Key, Font, SystemBrushes.ControlText, 2, y + 3);
                int x1 = textWidth + (int)((item.StartDate - min).TotalDays / span * (Width - textWidth - 4));
                int x2 = textWidth + (int)((item.EndDate - min).TotalDays / span * (Width - textWidth - 4));
                e.Graphics.FillRectangle(item is GroupItem ? Brushes.DimGray : Brushes.SteelBlue, x1, y + 3, Math.Max(2, x2 - x1), rowHeight - 6);
            }
        }
    }

    /// <summary>A list that also finds its items by key.</summary>
    public class ItemList<T> : Collection<T>
    {
        public void RemoveAll(Predicate<T> match)
        {
            foreach (T item in this.Where(i => match(i)).ToList()) Remove(item);
        }
    }

    public class TaskCollection : ItemList<TaskItem>
    {
        private readonly Gantt _gantt;
        internal TaskCollection(Gantt gantt) { _gantt = gantt; }
        public TaskItem FindItemByKey(string key) => this.FirstOrDefault(t => t.Key == key);

        protected override void InsertItem(int index, TaskItem item)
        {
            item.Gantt = _gantt;
            item.Order = _gantt.AllItems.Select(i => i.Order).DefaultIfEmpty(-1).Max() + 1;
            if (item.TaskType == TaskItem.TaskTypes.Normal) item.TaskType = _gantt.DefaultTaskType;
            base.InsertItem(index, item);
        }

        protected override void RemoveItem(int index)
        {
            _gantt.Detach(this[index]);
            base.RemoveItem(index);
        }
    }

    public class GroupCollection : ItemList<GroupItem>
    {
        private readonly Gantt _gantt;
        internal GroupCollection(Gantt gantt) { _gantt = gantt; }
        public GroupItem FindItemByKey(string key) => this.FirstOrDefault(g => g.Key == key);
        /// <summary>The group with that key; Nothing when there is none.</summary>
        public GroupItem this[string key] => FindItemByKey(key);

        protected override void InsertItem(int index, GroupItem item)
        {
            item.Gantt = _gantt;
            item.Order = _gantt.AllItems.Select(i => i.Order).DefaultIfEmpty(-1).Max() + 1;
            base.InsertItem(index, item);
        }

        protected override void RemoveItem(int index)
        {
            _gantt.Detach(this[index]);
            base.RemoveItem(index);
        }
    }

    public class ResourceCollection : ItemList<ResourceItem>
    {
        private readonly Gantt _gantt;
        internal ResourceCollection(Gantt gantt) { _gantt = gantt; }
        public ResourceItem FindItemByKey(string key) => this.FirstOrDefault(r => r.Key == key);

        protected override void InsertItem(int index, ResourceItem item)
        {
            item.Gantt = _gantt;
            if (string.IsNullOrEmpty(item.Key)) item.Key = Guid.NewGuid().ToString("N");
            base.InsertItem(index, item);
        }

        protected override void RemoveItem(int index)
        {
            ResourceItem res = this[index];
            foreach (TaskItem t in _gantt.Tasks)
            {
                t.Resources.RemoveAll(r => r.Resource == res);
                foreach (WorkItem w in t.Works) w.AssignedResources.RemoveAll(r => r.Resource == res);
            }
            base.RemoveItem(index);
        }

        protected override void ClearItems()
        {
            foreach (TaskItem t in _gantt.Tasks)
            {
                t.Resources.Clear();
                foreach (WorkItem w in t.Works) w.AssignedResources.Clear();
            }
            base.ClearItems();
        }
    }
}
