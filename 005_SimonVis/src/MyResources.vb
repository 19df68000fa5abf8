Namespace My.Resources

    ''' <summary>
    ''' The viewer's texts stand in 001 (SiMon_Languages.Resources); this gives them the My.Resources
    ''' name the viewer's own code reads them by (e.g. the wsConnInfo_* texts of GetConnectionInformation).
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                Return Global.SiMon_Languages.Resources.ResourceManager
            End Get
        End Property
    End Module
End Namespace
