' Windows Forms state (the window hook, the forms on screen) is process-wide.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
