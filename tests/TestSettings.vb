' The tag field, the client's endpoint and CoreControl's spool folder are shared by the whole
' process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
