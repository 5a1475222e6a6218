' The stand-in's application, documents and prompt replies are process-wide, so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
