'------------------------------------------------------------------------------
' Risorse del progetto (My.Resources), come le genera Visual Studio da Resources.resx.
'------------------------------------------------------------------------------

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("AggiornamentoSchede.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Bratevia() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Bratevia"), System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
