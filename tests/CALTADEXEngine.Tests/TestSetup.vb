' Test classes share SettingsManager's process-wide settings, so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
