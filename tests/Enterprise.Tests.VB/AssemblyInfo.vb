' The database tests share one database and one logged-in session: run them one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
