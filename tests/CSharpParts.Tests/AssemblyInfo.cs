// The parts keep process-wide singletons (Config, CommandQueueClient, the type system).
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
