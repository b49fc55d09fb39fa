' Proxy and timeout settings are shared by every service instance, so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
