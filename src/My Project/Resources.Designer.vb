Namespace My.Resources

    '''<summary>
    '''  The strongly typed resources of My Project\Resources.resx.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("dranoNor.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ddocdocLogo() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("ddocdocLogo"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
