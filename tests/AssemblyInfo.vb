' The tests share the server's working folder and its native state.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
