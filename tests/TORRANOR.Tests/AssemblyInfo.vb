' The tests run one after the other: Mono loads assemblies unreliably from several threads at once,
' and the plug-in's app spaces and the host's current drawing are shared.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
