' Windows Forms runs its windows on the thread that made them: all tests on one thread, one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True, MaxParallelThreads:=1)>
