' The parts keep their state in process-wide places (Mono's registry, the certificate store, the
' current directory), so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
