Namespace My.Resources

    ''' <summary>
    ''' The resources that installApp unpacks and the key that ChkLicenseFile verifies with.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("xcSetup.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property xCELLcolor2_pub() As String
            Get
                Return ResourceManager.GetString("xCELLcolor2_pub")
            End Get
        End Property

        ''' <summary>
        ''' The bytes of a binary resource.
        ''' </summary>
        Friend Function GetItem(ByVal name As String) As Byte()
            Return CType(ResourceManager.GetObject(name), Byte())
        End Function

        ''' <summary>
        ''' The text of a text resource.
        ''' </summary>
        Friend Function GetItemString(ByVal name As String) As String
            Return ResourceManager.GetString(name)
        End Function
    End Module
End Namespace
