' The stand-in's store is one per process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
