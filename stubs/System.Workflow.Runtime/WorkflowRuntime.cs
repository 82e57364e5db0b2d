// Stand-in for the Windows Workflow Foundation 3 runtime (System.Workflow.Runtime.dll), which Mono
// lacks: only the members GeneralServiceBL's MessageUtility calls. CreateWorkflow builds the
// workflow type and sets each named argument on the public property of that name (as WF3 does);
// ManualWorkflowSchedulerService.RunWorkflow runs a started instance on the calling thread by
// calling the workflow's public parameterless Execute method, which stands for its activity tree.
using System;
using System.Collections.Generic;
using System.Reflection;

namespace System.Workflow.Runtime
{
    public class WorkflowRuntime
    {
        internal static readonly Dictionary<Guid, WorkflowInstance> Instances = new Dictionary<Guid, WorkflowInstance>();

        public WorkflowInstance CreateWorkflow(Type workflowType, Dictionary<string, object> namedArgumentValues)
        {
            object workflow = Activator.CreateInstance(workflowType);
            if (namedArgumentValues != null)
                foreach (KeyValuePair<string, object> arg in namedArgumentValues)
                {
                    PropertyInfo prop = workflowType.GetProperty(arg.Key);
                    if (prop == null || !prop.CanWrite)
                        throw new ArgumentException("Workflow " + workflowType.FullName + " has no settable property " + arg.Key);
                    prop.SetValue(workflow, arg.Value, null);
                }
            WorkflowInstance instance = new WorkflowInstance(Guid.NewGuid(), workflow);
            lock (Instances) Instances[instance.InstanceId] = instance;
            return instance;
        }
    }

    public sealed class WorkflowInstance
    {
        internal readonly object Workflow;
        internal bool Started;

        internal WorkflowInstance(Guid id, object workflow)
        {
            InstanceId = id;
            Workflow = workflow;
        }

        public Guid InstanceId { get; }

        public void Start()
        {
            Started = true;
        }
    }
}

namespace System.Workflow.Runtime.Hosting
{
    public class ManualWorkflowSchedulerService
    {
        public bool RunWorkflow(Guid workflowInstanceId)
        {
            WorkflowInstance instance;
            lock (WorkflowRuntime.Instances)
            {
                if (!WorkflowRuntime.Instances.TryGetValue(workflowInstanceId, out instance) || !instance.Started)
                    return false;
                WorkflowRuntime.Instances.Remove(workflowInstanceId);
            }
            MethodInfo execute = instance.Workflow.GetType().GetMethod("Execute", Type.EmptyTypes);
            if (execute == null)
                throw new InvalidOperationException("Workflow " + instance.Workflow.GetType().FullName + " has no public Execute()");
            execute.Invoke(instance.Workflow, null);
            return true;
        }
    }
}
