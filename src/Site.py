# The generator imports this module before the ScriptLogic of a run is executed.
