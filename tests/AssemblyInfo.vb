' Windows Forms state (the shared skin bitmaps, the window hook) is process-wide.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
