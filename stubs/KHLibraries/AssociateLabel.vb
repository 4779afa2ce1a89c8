' Stand-in for the maker's KHWPFMatSearch assembly (not available here).
Namespace KHWPFMatSearch

    ''' <summary>
    ''' Stand-in for the maker's KHWPFMatSearch settings: the word that stands for an associate.
    ''' </summary>
    Public Class Globals
        Public Shared Property AssociateLabel As String = "Associate"
    End Class

End Namespace
