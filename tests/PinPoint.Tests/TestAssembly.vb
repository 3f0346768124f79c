' WinForms under Mono is not safe for tests that run side by side (libgdiplus crashes), so the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
