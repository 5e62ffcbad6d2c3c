' The program's tests start it on its fixed ports, one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
