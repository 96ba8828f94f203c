' The units, the control bus and the SCADA port are shared by the whole process: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
