' The game keeps its state in shared members, so test classes must not run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
