' libgdiplus crashes when tests draw in parallel.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
