' One database on the SQL Server stand-in and fixed ports serve every test: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
' Each test starts from its own state (Support/CleanSlate.vb).
<Assembly: CleanSlate>
