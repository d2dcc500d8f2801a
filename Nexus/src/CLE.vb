' Plain data classes describing a layout. A CLE_Root holds a name, a description, a thumbnail
' string and an ordered list of CLE_Row objects. Each row holds CLE_Cell objects, and each cell
' holds CLE_Rule entries made of role, condition and action strings. The root also carries a list
' of MyRectangle zones and a list of tooltip strings. None of the classes has a constructor or any
' logic, so every List property stays Nothing until a caller assigns one; code that walks rows,
' cells, rules or zones must check for Nothing first.
Namespace Nexus

    ''' <summary>
    ''' One rule of a cell. All three parts are free-form strings, and nothing here parses or
    ''' validates them.
    ''' </summary>
    Public Class CLE_Rule
        Private _role As String
        Public Property role As String
            Get
                Return _role
            End Get
            Set(value As String)
                _role = value
            End Set
        End Property
        Private _condition As String
        Public Property condition As String
            Get
                Return _condition
            End Get
            Set(value As String)
                _condition = value
            End Set
        End Property
        Private _action As String
        Public Property action As String
            Get
                Return _action
            End Get
            Set(value As String)
                _action = value
            End Set
        End Property
    End Class
    Public Class CLE_Cell
        Private _id As String
        Public Property id As String
            Get
                Return _id
            End Get
            Set(value As String)
                _id = value
            End Set
        End Property
        Private _class As String
        ''' <summary>
        ''' The brackets are needed because Class is a reserved word in Visual Basic.
        ''' </summary>
        Public Property [class] As String
            Get
                Return _class
            End Get
            Set(value As String)
                _class = value
            End Set
        End Property
        Private _subclass As String
        Public Property subclass As String
            Get
                Return _subclass
            End Get
            Set(value As String)
                _subclass = value
            End Set
        End Property
        ''' <summary>
        ''' A width held as a Single percentage. Nothing here checks its range or makes the cells of
        ''' one row add up to any total.
        ''' </summary>
        Private _WidthPct As Single
        Public Property WidthPct As Single
            Get
                Return _WidthPct
            End Get
            Set(value As Single)
                _WidthPct = value
            End Set
        End Property
        Private _title As String
        Public Property title As String
            Get
                Return _title
            End Get
            Set(value As String)
                _title = value
            End Set
        End Property
        Private _rules As List(Of CLE_Rule)
        Public Property rules As List(Of CLE_Rule)
            Get
                Return _rules
            End Get
            Set(value As List(Of CLE_Rule))
                _rules = value
            End Set
        End Property
    End Class
    Public Class CLE_Row
        Private _id As String
        Public Property id As String
            Get
                Return _id
            End Get
            Set(value As String)
                _id = value
            End Set
        End Property
        Private _cells As List(Of CLE_Cell)
        Public Property cells As List(Of CLE_Cell)
            Get
                Return _cells
            End Get
            Set(value As List(Of CLE_Cell))
                _cells = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Zones and ZoneTooltips are two independent lists. Nothing in this class keeps their lengths
    ''' or order in step, so any pairing by index is up to the code that fills them.
    ''' </summary>
    Public Class CLE_Root
        Private _Name As String
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property
        Private _Description As String
        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
            End Set
        End Property
        Private _Thumbnail As String
        Public Property Thumbnail As String
            Get
                Return _Thumbnail
            End Get
            Set(value As String)
                _Thumbnail = value
            End Set
        End Property
        Private _Rows As List(Of CLE_Row)
        Public Property Rows As List(Of CLE_Row)
            Get
                Return _Rows
            End Get
            Set(value As List(Of CLE_Row))
                _Rows = value
            End Set
        End Property
        Private _Zones As List(Of MyRectangle)
        Public Property Zones As List(Of MyRectangle)
            Get
                Return _Zones
            End Get
            Set(value As List(Of MyRectangle))
                _Zones = value
            End Set
        End Property
        Private _ZoneTooltips As List(Of String)
        Public Property ZoneTooltips As List(Of String)
            Get
                Return _ZoneTooltips
            End Get
            Set(value As List(Of String))
                _ZoneTooltips = value
            End Set
        End Property
    End Class

End Namespace
