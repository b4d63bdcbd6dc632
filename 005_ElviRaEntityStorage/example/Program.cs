// Example: a caller declares a small entity model, reads it from Eson text into an entity space,
// changes it and writes the space back as Eson.
using System;
using System.Linq;
using System.Reflection;
using ElviRa.EntityStorage;
using ElviRa.EntityStorage.Conversion;
using ElviRa.EntityStorage.Eson;
using ElviRa.EntityStorage.Impl;

namespace Example
{
    [Entity, ShortHand("Title", "Hours")]
    public interface Task : IEntity
    {
        string Title { get; set; }
        int Hours { get; set; }
        /// <summary>
        /// Task.Project and Project.Tasks name each other, and the implementation classes below
        /// keep both sides consistent.
        /// </summary>
        [Reciprocal("Tasks")] Project Project { get; set; }
    }

    [Entity]
    public interface Project : IEntity
    {
        string Name { get; set; }
        [Reciprocal("Project")] Vector<Task> Tasks { get; }
    }

    [ImplementsEntity(typeof(Task))]
    class TaskImpl : EntityImpl<Task>, Task
    {
        private string _title;
        private int _hours;
        private Project _project;

        public TaskImpl(string id, IEntityRepository repository) : base(id, repository) { }

        public string Title { get { return _title; } set { _title = value; AnnounceChanged(); } }
        public int Hours { get { return _hours; } set { _hours = value; AnnounceChanged(); } }

        /// <summary>
        /// The project's task list keeps both sides in step through Connect and Disconnect.
        /// </summary>
        public Project Project
        {
            get { return _project; }
            set
            {
                if (value == _project) return;
                // Clearing goes through the old project's list and setting goes through the new
                // project's list. This setter never writes _project itself. Setting the current
                // value, null included, returns early above.
                if (value == null) _project.Tasks.Remove(this);
                else value.Tasks.Add(this);
            }
        }

        /// <summary>
        /// Sets the field and announces the change without touching any vector. Because of this,
        /// Connect can call it without re-entering the Project setter, which would call back into
        /// the vector.
        /// </summary>
        internal void Link(Project project)
        {
            _project = project;
            AnnounceChanged();
        }
    }

    [ImplementsEntity(typeof(Project))]
    class ProjectImpl : EntityImpl<Project>, Project
    {
        private string _name;

        public ProjectImpl(string id, IEntityRepository repository) : base(id, repository)
        {
            // Each project owns its own vector. The vector is given the project so that Connect
            // can link tasks back to it.
            Tasks = new TaskVector(this, repository);
        }

        public string Name { get { return _name; } set { _name = value; AnnounceChanged(); } }
        public Vector<Task> Tasks { get; }

        private sealed class TaskVector : EntityVector<Project, Task>
        {
            public TaskVector(Project project, IEntityRepository repository) : base(project, repository) { }

            protected override void Connect(Task task)
            {
                // A task that already has a project is first removed from that project's list, so
                // no task sits in two lists.
                if (task.Project != null) task.Project.Tasks.Remove(task);
                ((TaskImpl)task).Link(_thisEntity);
            }

            protected override void Disconnect(Task task)
            {
                ((TaskImpl)task).Link(null);
            }
        }
    }

    static class Program
    {
        private const string Eson = @"
// A project with two tasks, and a third task not yet planned in.
p1 = Project { Name: ""Garden shed"" Tasks: [ t1 t2 ] }
t1 = Task (Foundation 6)
t2 = Task { Title: Walls Hours: 10 }
t3 = Task (Roof @)
";

        static void Main()
        {
            Assembly model = typeof(Program).Assembly;
            // The map, the converter and the space are all built from this assembly, which holds
            // the entity interfaces and their ImplementsEntity classes.
            var map = new ImplementationMap(model);
            var converter = new TypeConverter(model);
            IEntitySpace space = new EntitySpace(map);

            IParseProcessor parser = new ParseProcessor(map, space, converter);
            Parser.Parse(Eson, parser);
            // The parse processor is closed before anything is read from the space.
            parser.Close();

            var shed = space.Get<Project>("p1");
            var roof = space.Get<Task>("t3");
            roof.Hours = 8;
            // This assignment goes through shed's Tasks vector, so shed.Tasks then holds t1, t2
            // and t3. With the shorthand giving t1 6 hours, the next line reports 3 tasks and 6 +
            // 10 + 8 = 24 hours.
            roof.Project = shed;
            space.Get<Task>("t1").Title = "Concrete base";
            Console.WriteLine("// {0}: {1} tasks, {2} hours", shed.Name, shed.Tasks.Count, shed.Tasks.Sum(t => t.Hours));

            // The whole space is written back, including t1's new title and t3 now under p1.
            new SerializeProcessor(map, converter).Serialize(space, new Writer(Console.Out, true));
            Console.WriteLine();
        }
    }
}
