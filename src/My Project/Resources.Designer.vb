Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ElneZa.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The playable formats as XML: a Media root holding Format elements, each with a Type and
        ''' Extension children.
        ''' </summary>
        Friend ReadOnly Property ReceptiveFormat() As String
            Get
                Return ResourceManager.GetString("ReceptiveFormat")
            End Get
        End Property

    End Module

End Namespace
