''' <summary>
''' Parameterless callback type, so any Sub taking no arguments can be passed as an action.
''' </summary>
Friend Delegate Sub ActionHandler()
