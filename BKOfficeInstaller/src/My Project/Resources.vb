Namespace My.Resources
    ''' <summary>
    ''' The resources compiled from Resources.resx: Kernal.ReleaseFile reads each entry of Kernal.Files
    ''' from here by its key.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property ResourceManager As New Global.System.Resources.ResourceManager("BKOfficeInstaller.Resources", GetType(Resources).Assembly)
    End Module
End Namespace
