using Xunit;

// The service's remote-control port is fixed (31754) and the service reads its configuration
// beside the running program, so test classes must not run at the same time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
