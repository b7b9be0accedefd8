using Xunit;

// The stand-ins are chosen by process-wide settings (environment variables, the configuration file) that
// several areas' tests set, and Mono's first read of the configuration is not safe from two threads: run
// the test classes one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
