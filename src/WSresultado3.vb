''' <summary>
''' The JSON data of the cancellation service's reply.
''' </summary>
Public Class WSresultado3
    ''' <summary>The cancellation acknowledgement XML; empty when none came back.</summary>
    Public Property acuse As String
End Class
