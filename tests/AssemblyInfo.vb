' The tests share the registry, the event log, the licence file and the service's log switch.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
