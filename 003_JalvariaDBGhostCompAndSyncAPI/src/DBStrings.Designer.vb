'------------------------------------------------------------------------------
' Strongly typed access to DBStrings.resx, in the form the resource generator writes it.
'------------------------------------------------------------------------------

Friend Module DBStrings

    Private resourceMan As Global.System.Resources.ResourceManager

    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If resourceMan Is Nothing Then
                resourceMan = New Global.System.Resources.ResourceManager("Jalvaria.DBGhost.CompAndSyncAPI.DBStrings", GetType(DBStrings).Assembly)
            End If
            Return resourceMan
        End Get
    End Property

    Friend ReadOnly Property Str_ForeignKeyDuplicatedScreenMessage() As String
        Get
            Return ResourceManager.GetString("Str_ForeignKeyDuplicatedScreenMessage")
        End Get
    End Property

    Friend ReadOnly Property Str_IndexDuplicatedScreenMessage() As String
        Get
            Return ResourceManager.GetString("Str_IndexDuplicatedScreenMessage")
        End Get
    End Property
End Module
