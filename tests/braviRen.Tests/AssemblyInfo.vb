' The tests share the process-wide ahUtility.InstancePhysicalPath, HttpContext.Current and the
' test databases, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
