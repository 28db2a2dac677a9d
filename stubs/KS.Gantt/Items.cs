// Stand-in for the KS.Gantt planner items (KS.Gantt.dll): tasks, groups, dependencies, resources,
// skills and works, with their scheduling rules and custom properties.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace KS.Gantt
{
    public enum TaskRelationTypes { FinishToStart = 0, StartToStart = 1, FinishToFinish = 2, StartToFinish = 3 }
    public enum TaskRelationModes { Flexible = 0, Strict = 1 }
    public enum DurationTypes { Days = 0, Hours = 1 }
    public enum DateRules { None = 0, StartNoEarlierThan = 1, StartNoLaterThan = 2, MustStartOn = 3, FinishNoEarlierThan = 4, FinishNoLaterThan = 5, MustFinishOn = 6 }
    public enum TaskStatus { NotStarted = 0, InProgress = 1, Completed = 2 }
    public enum CalendarCombinationModes { ProjectAndTask = 0, TaskOnly = 1 }

    public abstract class GanttItem
    {
        private readonly Dictionary<string, string> _properties = new Dictionary<string, string>();
        private DateTime _start = DateTime.Today, _end = DateTime.Today.AddDays(1);

        internal Gantt Gantt { get; set; }
        internal int Order { get; set; }

        public string Key { get; set; } = Guid.NewGuid().ToString("N");
        public string Text { get; set; }
        public string Description { get; set; }
        public object Tag { get; set; }
        public bool LockToRow { get; set; }
        public bool Modified { get; set; }
        public object Granularity { get; set; }
        public object FormatStyle { get; set; }
        public object RowBackgroundStyle { get; set; }
        public object DataGridRowBackgroundStyle { get; set; }
        public object DataGridRowForegroundStyle { get; set; }
        public abstract GanttItemType ItemType { get; }

        public virtual DateTime StartDate
        {
            get => _start;
            set { TimeSpan d = _end - _start; _start = value; if (_end < _start && d >= TimeSpan.Zero) _end = _start + d; }
        }

        public virtual DateTime EndDate { get => _end; set => _end = value; }

        public virtual TimeSpan Duration
        {
            get => EndDate - StartDate;
            set => EndDate = StartDate + value;
        }

        public double DurationDays => Duration.TotalDays;

        public GroupItem ParentItem { get; internal set; }
        public string ParentItemKey => ParentItem?.Key ?? "";

        /// <summary>The item's row among the shown rows; -1 inside a collapsed group or outside a chart.</summary>
        public int RowIndex => Gantt == null ? -1 : Gantt.VisibleRows().IndexOf(this);

        /// <summary>A custom property (Owner, Priority ...); Nothing when it was never set.</summary>
        public object GetProperty(string name) => _properties.TryGetValue(name, out string v) ? v : null;
        public void SetProperty(string name, string value) => _properties[name] = value;

        public string GetPropertiesXML() =>
            new XElement("Properties", _properties.Select(p => new XElement("Property", new XAttribute("Name", p.Key), p.Value ?? ""))).ToString(SaveOptions.DisableFormatting);

        public void SetPropertiesXML(string xml)
        {
            _properties.Clear();
            if (string.IsNullOrEmpty(xml)) return;
            foreach (XElement p in XElement.Parse(xml).Elements("Property"))
                _properties[(string)p.Attribute("Name")] = p.Value;
        }

        internal IEnumerable<KeyValuePair<string, string>> Properties => _properties;

        public void BeginEdit() { }
        public void EndEdit() { Modified = true; Gantt?.Invalidate(); }
    }

    public class GroupItem : GanttItem
    {
        public override GanttItemType ItemType => GanttItemType.Group;
        public ItemList<GanttItem> ChildItems { get; } = new ItemList<GanttItem>();
        public bool IsExpanded { get; internal set; } = true;

        public void AddChild(GanttItem item)
        {
            if (item == this || ChildItems.Contains(item)) return;
            item.ParentItem?.ChildItems.Remove(item);
            item.ParentItem = this;
            ChildItems.Add(item);
            FitToChildren();
        }

        public void RemoveChild(string key)
        {
            GanttItem item = ChildItems.FirstOrDefault(c => c.Key == key);
            if (item == null) return;
            ChildItems.Remove(item);
            item.ParentItem = null;
        }

        public void Collapse() { IsExpanded = false; Gantt?.Invalidate(); }

        /// <summary>Spans the group from its earliest child start to its latest child end.</summary>
        internal void FitToChildren()
        {
            foreach (GroupItem sub in ChildItems.OfType<GroupItem>()) sub.FitToChildren();
            if (ChildItems.Count == 0) return;
            EndDate = ChildItems.Max(c => c.EndDate);
            base.StartDate = ChildItems.Min(c => c.StartDate);
            EndDate = ChildItems.Max(c => c.EndDate);
        }
    }

    public class TaskItem : GanttItem
    {
        /// <summary>0: not fixed; 1 and 2: units or work fixed; 3: duration fixed.</summary>
        public enum TaskTypes { Normal = 0, FixedUnits = 1, FixedWork = 2, FixedDuration = 3, GroupLine = 4 }

        public override GanttItemType ItemType => GanttItemType.Task;
        public TaskTypes TaskType { get; set; }
        public bool IsMilestone { get; set; }
        public bool ASAP { get; set; }
        public bool Estimated { get; set; }
        public bool IsGroup { get; set; }
        public string CalendarKey { get; set; }
        public DurationTypes DurationType { get; set; }
        public DateRules StartDateRule { get; set; }
        public DateRules EndDateRule { get; set; }
        public TaskStatus Status { get; set; }
        public int Priority { get; set; } = 500;
        public CalendarCombinationModes ProjectCalendarCombinationMode { get; set; }
        public DateTime EarliestStartDate { get; set; }
        public DateTime EarliestEndDate { get; set; }
        public DateTime LatestStartDate { get; set; }
        public DateTime LatestEndDate { get; set; }
        public double PercentDone { get; set; }
        public double PercentDonePercent { get; set; }

        public ItemList<TaskRelation> Dependencies { get; } = new ItemList<TaskRelation>();
        public ResourceRelationCollection Resources { get; } = new ResourceRelationCollection();
        public ItemList<WorkItem> Works { get; } = new ItemList<WorkItem>();

        /// <summary>Makes this task follow another one, after a delay in days.</summary>
        public TaskRelation AddDependence(TaskItem task, double delayDays, TaskRelationModes mode)
        {
            var rel = new TaskRelation(task) { DelayDays = delayDays, TaskRelationMode = mode };
            Dependencies.Add(rel);
            return rel;
        }

        internal double Units => Resources.Sum(r => r.Unit);

        internal double Cost => Resources.Sum(r => r.Unit * DurationDays * Gantt.HoursPerDay * r.Resource.CostPerHour);

        /// <summary>
        /// Brings dates and work in line with the task's type: a fixed-duration (or normal) task
        /// keeps its dates and its works get the hours of their resources (units x days x hours a
        /// day); a fixed-units or fixed-work task keeps its work and gets the duration that its
        /// resources need for it. Then the parent groups are fitted again.
        /// </summary>
        public void Recalculate(bool force)
        {
            if (IsMilestone) EndDate = StartDate;
            double units = Units;
            if ((TaskType == TaskTypes.FixedUnits || TaskType == TaskTypes.FixedWork) && units > 0 && Works.Count > 0)
            {
                double work = Works.Sum(w => w.WorkHours);
                Duration = TimeSpan.FromDays(work / (units * Gantt.HoursPerDay));
            }
            else
            {
                foreach (WorkItem w in Works)
                    w.WorkHours = w.AssignedResources.Sum(r => r.Unit) * DurationDays * Gantt.HoursPerDay;
            }
            for (GroupItem g = ParentItem; g != null; g = g.ParentItem) g.FitToChildren();
            Gantt?.Invalidate();
        }

        /// <summary>Moves the task, keeping its duration, so that every dependency holds; True when it moved.</summary>
        internal bool ApplyDependencies()
        {
            DateTime earliest = DateTime.MinValue;
            foreach (TaskRelation d in Dependencies)
            {
                TimeSpan delay = TimeSpan.FromDays(d.DelayDays);
                DateTime start;
                switch (d.TaskRelationType)
                {
                    case TaskRelationTypes.StartToStart: start = d.Task.StartDate + delay; break;
                    case TaskRelationTypes.FinishToFinish: start = d.Task.EndDate + delay - Duration; break;
                    case TaskRelationTypes.StartToFinish: start = d.Task.StartDate + delay - Duration; break;
                    default: start = d.Task.EndDate + delay; break;
                }
                if (start > earliest) earliest = start;
            }
            bool move = Dependencies.Count > 0 && (StartDate < earliest || (ASAP && StartDate > earliest));
            if (move)
            {
                TimeSpan duration = Duration;
                StartDate = earliest;
                EndDate = earliest + duration;
            }
            return move;
        }
    }

    public class TaskRelation
    {
        internal TaskRelation(TaskItem task) { Task = task; }
        /// <summary>The task that this one depends on.</summary>
        public TaskItem Task { get; }
        public double DelayDays { get; set; }
        public TaskRelationModes TaskRelationMode { get; set; }
        public TaskRelationTypes TaskRelationType { get; set; }
        public DurationTypes DelayDurationType { get; set; }
    }

    public class ResourceItem
    {
        private readonly Dictionary<string, string> _properties = new Dictionary<string, string>();
        internal Gantt Gantt { get; set; }

        public string Key { get; set; }
        public string Text { get; set; }
        public string Description { get; set; }
        public string Role { get; set; }
        public double CostPerHour { get; set; }
        public ItemList<SkillItem> Skills { get; } = new ItemList<SkillItem>();

        /// <summary>The tasks of the chart that this resource works on.</summary>
        public List<TaskItem> AssignedTasks => Gantt == null ? new List<TaskItem>() : Gantt.Tasks.Where(t => t.Resources.Any(r => r.Resource == this)).ToList();

        public object GetProperty(string name) => _properties.TryGetValue(name, out string v) ? v : null;
        public void SetProperty(string name, string value) => _properties[name] = value;
        internal IEnumerable<KeyValuePair<string, string>> Properties => _properties;
    }

    public class ResourceRelation
    {
        public ResourceRelation(ResourceItem resource, double proposedUnit) : this(resource, proposedUnit, false) { }
        public ResourceRelation(ResourceItem resource, double proposedUnit, bool responsible)
        {
            Resource = resource;
            ProposedUnit = proposedUnit;
            Responsible = responsible;
        }

        public ResourceItem Resource { get; }
        public double ProposedUnit { get; set; }
        public bool Responsible { get; }
        /// <summary>The share of the resource's time given to the task (1 = full time).</summary>
        public double Unit => ProposedUnit;
    }

    /// <summary>Relations of resources to a task or a work: a resource is taken once.</summary>
    public class ResourceRelationCollection : ItemList<ResourceRelation>
    {
        protected override void InsertItem(int index, ResourceRelation item)
        {
            if (item?.Resource == null || this.Any(r => r.Resource == item.Resource)) return;
            base.InsertItem(index, item);
        }
    }

    public class SkillItem
    {
        public string Text { get; set; }
        public string Description { get; set; }
    }

    public class WorkItem
    {
        public double WorkHours { get; set; }
        public SkillItem Skill { get; set; }
        public ResourceRelationCollection AssignedResources { get; } = new ResourceRelationCollection();
    }

    /// <summary>A grid of the chart's rows (the chart's left part); nothing of it is used beyond its type.</summary>
    public class GanttDataGrid : System.Windows.Forms.DataGridView { }
}
