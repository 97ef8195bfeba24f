' WinForms controls under Mono crash the test host when tests run in parallel.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
