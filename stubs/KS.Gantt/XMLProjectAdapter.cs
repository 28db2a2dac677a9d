// Stand-in for KS.Gantt.XMLProjectAdapter (KS.Gantt.dll): the whole plan as XML and back
// (groups, tasks, dependencies, resources, skills, works and custom properties).
using System;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace KS.Gantt
{
    public class XMLProjectAdapter
    {
        private readonly Gantt _gantt;
        public XMLProjectAdapter(Gantt gantt) { _gantt = gantt; }

        private static string D(DateTime d) => d.ToString("o", CultureInfo.InvariantCulture);
        private static string N(double d) => d.ToString("R", CultureInfo.InvariantCulture);

        public string GetXML()
        {
            XElement Item(GanttItem i, string name) => new XElement(name,
                new XAttribute("Key", i.Key ?? ""), new XAttribute("Text", i.Text ?? ""), new XAttribute("Description", i.Description ?? ""),
                new XAttribute("Parent", i.ParentItemKey), new XAttribute("Order", i.Order),
                new XAttribute("Start", D(i.StartDate)), new XAttribute("End", D(i.EndDate)),
                new XElement("Properties", i.Properties.Select(p => new XElement("Property", new XAttribute("Name", p.Key), p.Value ?? ""))));
            var doc = new XElement("Project",
                new XAttribute("ViewMode", _gantt.ViewMode), new XAttribute("DefaultTaskType", (int)_gantt.DefaultTaskType),
                new XElement("Skills", _gantt.Skills.Select(s => new XElement("Skill", new XAttribute("Text", s.Text ?? ""), new XAttribute("Description", s.Description ?? "")))),
                new XElement("Resources", _gantt.Resources.Select(r => new XElement("Resource",
                    new XAttribute("Key", r.Key ?? ""), new XAttribute("Text", r.Text ?? ""), new XAttribute("Description", r.Description ?? ""),
                    new XAttribute("Role", r.Role ?? ""), new XAttribute("CostPerHour", N(r.CostPerHour)),
                    r.Skills.Select(s => new XElement("Skill", s.Text)),
                    new XElement("Properties", r.Properties.Select(p => new XElement("Property", new XAttribute("Name", p.Key), p.Value ?? "")))))),
                new XElement("Groups", _gantt.Groups.Select(g => { XElement e = Item(g, "Group"); e.Add(new XAttribute("Expanded", g.IsExpanded)); return e; })),
                new XElement("Tasks", _gantt.Tasks.Select(t =>
                {
                    XElement e = Item(t, "Task");
                    e.Add(new XAttribute("TaskType", (int)t.TaskType), new XAttribute("Milestone", t.IsMilestone), new XAttribute("ASAP", t.ASAP),
                          new XAttribute("PercentDone", N(t.PercentDone)),
                          t.Dependencies.Select(d => new XElement("Dependency", new XAttribute("Task", d.Task.Key), new XAttribute("Delay", N(d.DelayDays)),
                              new XAttribute("Type", (int)d.TaskRelationType), new XAttribute("Mode", (int)d.TaskRelationMode))),
                          t.Resources.Select(r => new XElement("Assignment", new XAttribute("Resource", r.Resource.Key), new XAttribute("Unit", N(r.ProposedUnit)), new XAttribute("Responsible", r.Responsible))),
                          t.Works.Select(w => new XElement("Work", new XAttribute("Skill", w.Skill?.Text ?? ""), new XAttribute("Hours", N(w.WorkHours)),
                              w.AssignedResources.Select(r => new XElement("Assignment", new XAttribute("Resource", r.Resource.Key), new XAttribute("Unit", N(r.ProposedUnit)))))));
                    return e;
                })));
            return doc.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>Replaces the chart's plan with the one written by GetXML.</summary>
        public void LoadXML(string xml)
        {
            XElement doc = XElement.Parse(xml);
            _gantt.Tasks.Clear();
            _gantt.Groups.Clear();
            _gantt.Resources.Clear();
            _gantt.Skills.Clear();
            _gantt.ViewMode = (Gantt.ViewModes)Enum.Parse(typeof(Gantt.ViewModes), (string)doc.Attribute("ViewMode") ?? "Standard");
            _gantt.DefaultTaskType = (TaskItem.TaskTypes)((int?)doc.Attribute("DefaultTaskType") ?? 0);
            foreach (XElement s in doc.Element("Skills").Elements())
                _gantt.Skills.Add(new SkillItem { Text = (string)s.Attribute("Text"), Description = (string)s.Attribute("Description") });
            foreach (XElement r in doc.Element("Resources").Elements())
            {
                var res = new ResourceItem { Key = (string)r.Attribute("Key"), Text = (string)r.Attribute("Text"), Description = (string)r.Attribute("Description"),
                                             Role = (string)r.Attribute("Role"), CostPerHour = double.Parse((string)r.Attribute("CostPerHour"), CultureInfo.InvariantCulture) };
                foreach (XElement s in r.Elements("Skill")) { SkillItem skill = _gantt.Skills.FirstOrDefault(k => k.Text == s.Value); if (skill != null) res.Skills.Add(skill); }
                foreach (XElement p in r.Element("Properties").Elements()) res.SetProperty((string)p.Attribute("Name"), p.Value);
                _gantt.Resources.Add(res);
            }
            void Fill(GanttItem i, XElement e)
            {
                i.Key = (string)e.Attribute("Key");
                i.Text = (string)e.Attribute("Text");
                i.Description = (string)e.Attribute("Description");
                i.StartDate = DateTime.Parse((string)e.Attribute("Start"), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
                i.EndDate = DateTime.Parse((string)e.Attribute("End"), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
                foreach (XElement p in e.Element("Properties").Elements()) i.SetProperty((string)p.Attribute("Name"), p.Value);
            }
            foreach (XElement g in doc.Element("Groups").Elements())
            {
                var group = new GroupItem();
                Fill(group, g);
                _gantt.Groups.Add(group);
                group.Order = (int)g.Attribute("Order");
                if (!(bool)g.Attribute("Expanded")) group.Collapse();
            }
            foreach (XElement t in doc.Element("Tasks").Elements())
            {
                var task = new TaskItem();
                Fill(task, t);
                task.TaskType = (TaskItem.TaskTypes)(int)t.Attribute("TaskType");
                task.IsMilestone = (bool)t.Attribute("Milestone");
                task.ASAP = (bool)t.Attribute("ASAP");
                task.PercentDone = double.Parse((string)t.Attribute("PercentDone"), CultureInfo.InvariantCulture);
                _gantt.Tasks.Add(task);
                task.Order = (int)t.Attribute("Order");
                task.TaskType = (TaskItem.TaskTypes)(int)t.Attribute("TaskType");
            }
            foreach (XElement e in doc.Element("Groups").Elements().Concat(doc.Element("Tasks").Elements()))
            {
                string parent = (string)e.Attribute("Parent");
                if (string.IsNullOrEmpty(parent)) continue;
                GanttItem item = (GanttItem)_gantt.Tasks.FindItemByKey((string)e.Attribute("Key")) ?? _gantt.Groups.FindItemByKey((string)e.Attribute("Key"));
                DateTime start = item.StartDate, end = item.EndDate;
                _gantt.Groups.FindItemByKey(parent)?.AddChild(item);
                item.StartDate = start;
                item.EndDate = end;
            }
            foreach (XElement t in doc.Element("Tasks").Elements())
            {
                TaskItem task = _gantt.Tasks.FindItemByKey((string)t.Attribute("Key"));
                foreach (XElement d in t.Elements("Dependency"))
                {
                    TaskItem pred = _gantt.Tasks.FindItemByKey((string)d.Attribute("Task"));
                    if (pred == null) continue;
                    task.AddDependence(pred, double.Parse((string)d.Attribute("Delay"), CultureInfo.InvariantCulture), (TaskRelationModes)(int)d.Attribute("Mode"))
                        .TaskRelationType = (TaskRelationTypes)(int)d.Attribute("Type");
                }
                foreach (XElement a in t.Elements("Assignment"))
                {
                    ResourceItem res = _gantt.Resources.FindItemByKey((string)a.Attribute("Resource"));
                    if (res != null) task.Resources.Add(new ResourceRelation(res, double.Parse((string)a.Attribute("Unit"), CultureInfo.InvariantCulture), (bool)a.Attribute("Responsible")));
                }
                foreach (XElement w in t.Elements("Work"))
                {
                    var work = new WorkItem { Skill = _gantt.Skills.FirstOrDefault(s => s.Text == (string)w.Attribute("Skill")), WorkHours = double.Parse((string)w.Attribute("Hours"), CultureInfo.InvariantCulture) };
                    foreach (XElement a in w.Elements("Assignment"))
                    {
                        ResourceItem res = _gantt.Resources.FindItemByKey((string)a.Attribute("Resource"));
                        if (res != null) work.AssignedResources.Add(new ResourceRelation(res, double.Parse((string)a.Attribute("Unit"), CultureInfo.InvariantCulture)));
                    }
                    task.Works.Add(work);
                }
            }
        }
    }
}
