' The library keeps its switches in shared state, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
