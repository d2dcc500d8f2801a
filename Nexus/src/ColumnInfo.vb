' Pairs a column index with the ListViewItemComparer.ValueType used to compare that column.
Namespace Nexus

    Public Class ColumnInfo
        Private _Index As Integer
        Public Property Index As Integer
            Get
                Return _Index
            End Get
            Set(value As Integer)
                _Index = value
            End Set
        End Property
        Private _Type As ValueType
        Public Property Type As ValueType
            Get
                Return _Type
            End Get
            Set(value As ValueType)
                _Type = value
            End Set
        End Property

        ''' <summary>
        ''' Type is declared as System.ValueType, so the enum is stored boxed and must be cast back
        ''' to ListViewItemComparer.ValueType when read.
        ''' </summary>
        Public Sub New(ByVal idx As Integer, ByVal type As ListViewItemComparer.ValueType)
            Me.Index = idx
            Me.Type = type
        End Sub

    End Class

End Namespace
