' Holds one DataRow for the typed row classes. The row is set once by the protected constructor
' and read by subclasses through Data.
Namespace SQL

  Public Class DataRowWrapper
    Private _Data As DataRow

    Protected ReadOnly Property Data() As DataRow
      Get
        Return _Data
      End Get
    End Property

    Protected Sub New(ByVal Data As DataRow)
      _Data = Data
    End Sub
  End Class
End Namespace
