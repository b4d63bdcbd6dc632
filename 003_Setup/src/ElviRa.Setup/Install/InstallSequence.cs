using System;
using System.Collections.Generic;
using System.Linq;
using ElviRa.Setup.Progress;

namespace ElviRa.Setup.Install
{
    /// <summary>
    /// One change Setup makes. Execute makes it, Rollback undoes it when a later step fails (also
    /// after a partial Execute), and Commit finishes it once every step has run: what cannot be
    /// undone (deleting what was replaced or removed) is left to Commit. A step whose Condition
    /// answers false when its turn comes is skipped.
    /// </summary>
    public abstract class InstallStep
    {
        public Func<bool> Condition { get; set; }

        public virtual string Description { get { return GetType().Name; } }

        public virtual int StepCount { get { return 1; } }

        /// <summary>Where the step reports while it runs.</summary>
        protected ProgressMonitor Monitor { get; private set; }

        protected abstract void Execute();

        protected virtual void Rollback() { }

        protected virtual void Commit() { }

        internal virtual void Run(ProgressMonitor monitor, List<InstallStep> done)
        {
            Monitor = monitor;
            if (Condition == null || Condition())
            {
                monitor.Message(Description);
                done.Add(this);
                Execute();
            }
            monitor.StepForward();
        }

        internal void DoRollback() { Rollback(); }

        internal void DoCommit() { Commit(); }
    }

    /// <summary>Steps run in order, as one transaction when run by ExecuteTransacted.</summary>
    public class InstallSequence : InstallStep
    {
        readonly List<InstallStep> _steps = new List<InstallStep>();
        readonly string _description;

        public InstallSequence() : this(null) { }

        public InstallSequence(string description) : this(description, null) { }

        public InstallSequence(string description, Func<bool> condition)
        {
            _description = description;
            Condition = condition;
        }

        public override string Description { get { return _description ?? base.Description; } }

        public override int StepCount { get { return _steps.Sum(s => s.StepCount); } }

        public void Add(InstallStep step) { _steps.Add(step); }

        protected override void Execute() { }

        internal override void Run(ProgressMonitor monitor, List<InstallStep> done)
        {
            if (Condition != null && !Condition())
            {
                for (int i = 0; i < StepCount; i++)
                    monitor.StepForward();
                return;
            }
            monitor.Message(Description);
            monitor.Indent();
            try
            {
                foreach (InstallStep step in _steps)
                    step.Run(monitor, done);
            }
            finally
            {
                monitor.Outdent();
            }
        }

        /// <summary>
        /// Runs every step. When one fails, the steps run so far are rolled back, last first, and
        /// ExecutePhaseErrors is thrown; otherwise every step is committed, and the commit errors,
        /// if any, are thrown together as CommitPhaseErrors.
        /// </summary>
        public void ExecuteTransacted(ProgressMonitor monitor)
        {
            var done = new List<InstallStep>();
            try
            {
                Run(monitor, done);
            }
            catch (Exception e)
            {
                monitor.Message("Failed: rolling back", ProgressMonitor.Severity.Error, e);
                var errors = new List<Exception> { e };
                for (int i = done.Count - 1; i >= 0; i--)
                {
                    try { done[i].DoRollback(); }
                    catch (Exception r) { errors.Add(r); }
                }
                throw new ExecutePhaseErrors(errors);
            }
            var commitErrors = new List<Exception>();
            foreach (InstallStep step in done)
            {
                try { step.DoCommit(); }
                catch (Exception e) { commitErrors.Add(e); }
            }
            if (commitErrors.Count > 0)
                throw new CommitPhaseErrors(commitErrors);
        }
    }

    public class UninstallSequence : InstallSequence
    {
        public UninstallSequence() : base("Uninstall") { }
    }

    /// <summary>Steps that run after the main transaction has been committed.</summary>
    public class PostTransactionInstallSequence : InstallSequence
    {
        public PostTransactionInstallSequence(string description) : base(description) { }
    }

    /// <summary>A step failed: the first error, then any errors of the rollback.</summary>
    public class ExecutePhaseErrors : Exception
    {
        public ExecutePhaseErrors(IList<Exception> errors)
            : base(string.Join("\n", new[] { "Setup failed; its changes were rolled back." }.Concat(errors.Skip(1).Select(e => "Rollback error: " + e.Message))), errors[0])
        {
        }
    }

    /// <summary>Every step ran, but some could not be finished.</summary>
    public class CommitPhaseErrors : Exception
    {
        public CommitPhaseErrors(IList<Exception> errors)
            : base("Setup made its changes, but could not finish them all:\n" + string.Join("\n", errors.Select(e => e.Message)))
        {
        }
    }
}
