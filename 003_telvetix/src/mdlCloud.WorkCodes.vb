Imports Devart.Data.MySql
Imports ToolKit

Partial Public Module mdlCloud

    Public Class ts_web_workcode
        Public num As Int32
        Public title As String
        Public Sub New(_num As Int32, _title As String)
            num = _num
            title = _title
        End Sub

        ''' <summary>
        ''' Usato per comparare i codii di lavoro.
        ''' </summary>
        ''' <returns>Stringa univoca relativa al codice di lavoro.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Hash As String
            Get
                Return common.SimpleMD5(num.ToString() & title)
            End Get
        End Property

    End Class

End Module
