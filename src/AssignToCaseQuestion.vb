''' <summary>
''' Plain Boolean answer flags with no behaviour: SaveAsSingleAction, SetActionsGenerated and
''' AssignAsCompleteAction start True, every other flag False.
''' </summary>
Public Class AssignToCaseQuestion
    Public Property ApplyEmailDateToAllAttachments As Boolean
    Public Property StripEmailChain As Boolean
    Public Property SaveAsSingleAction As Boolean = True
    Public Property ShouldDeleteEmail As Boolean
    Public Property SetActionsGenerated As Boolean = True
    Public Property AssignAsCompleteAction As Boolean = True
    Public Property DoNotAskAgain As Boolean
    Public Property RetainAnswers As Boolean
End Class
