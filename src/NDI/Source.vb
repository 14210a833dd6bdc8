Namespace NDI
    ''' <summary>
    ''' One source found on the network, made from its NDI name "MACHINE (Source name)". The list
    ''' shows Name and the INI stores ToString, so both give the whole NDI name and a saved source is
    ''' found again by it.
    ''' </summary>
    Public Class Source
        Public ReadOnly Property Name As String
        ''' <summary>
        ''' The part inside the brackets, shown as the status once video plays.
        ''' </summary>
        Public ReadOnly Property SourceName As String
        ''' <summary>
        ''' The file name that the NDI DirectShow source filter opens, ndi://MACHINE/Source+name.
        ''' It stays text: the control window parses it with Uri.TryCreate, so an address that does
        ''' not parse leaves the player as it was.
        ''' </summary>
        Public ReadOnly Property Uri As String

        Public Sub New(ndiName As String)
            Name = ndiName
            ' The machine is what stands before the first "(", the source what stands between it
            ' and the last ")", so "PC (Cam (2))" gives "Cam (2)". A name without brackets is all
            ' machine.
            Dim machineName As String = ndiName.Trim()
            SourceName = ""
            Dim openAt As Integer = ndiName.IndexOf("("c)
            Dim closeAt As Integer = ndiName.LastIndexOf(")"c)
            If openAt >= 0 AndAlso closeAt > openAt Then
                machineName = ndiName.Substring(0, openAt).Trim()
                SourceName = ndiName.Substring(openAt + 1, closeAt - openAt - 1)
            End If
            ' Escaped as in a URL query: spaces become "+", and "+", "/", "&" and non-ASCII letters
            ' become %XX, so the filter reads the name back whole.
            Uri = "ndi://" & machineName & "/" & System.Net.WebUtility.UrlEncode(SourceName)
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Namespace
