// The plug-ins keep process-wide state (VelviVo's settings, the current folder it reads them from): one test at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
