' The tests create the program's WinForms controls, which Mono's WinForms does not allow on two
' threads at once: the test classes run one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
