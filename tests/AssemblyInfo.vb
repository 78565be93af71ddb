' The library keeps its state in shared fields, as one program does: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
