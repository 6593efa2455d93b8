' The parts keep process-wide singletons (Config, CommandQueueClient, the type system).
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
