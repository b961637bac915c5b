' SDKPro keeps one session per process (modMain.K and modMain.Xengine), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
