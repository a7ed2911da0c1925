''' <summary>
''' Lets a module refresh its data and react to changed objects.
''' </summary>
Public Interface IModule
    Sub triggerActualizeData()
    Sub handleObjectManagerEvent(addedOrChangedObject As BaseClassData)
End Interface
