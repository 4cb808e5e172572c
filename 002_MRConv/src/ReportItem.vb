''' <summary>
''' Describes one processed formula cell: its worksheet, its cell, the original and converted
''' formula, a comment and a converted flag. reportForm binds its grid columns to the property names
''' worksheet, cell, oldformula, newformula and comment, so renaming any of them breaks those
''' columns.
''' </summary>
Public Class ReportItem
    Dim worksheetName As String = Launcher.GetLocalization("unknown") 'name of the worksheet
    ''' <summary>
    ''' Unlike the other texts it has no default and starts as Nothing.
    ''' </summary>
    Dim cellName As String ' name of the cell
    Dim oldf As String = Launcher.GetLocalization("unknown") 'initial formula
    Dim newf As String = Launcher.GetLocalization("unknown") 'converted formula
    ''' <summary>
    ''' Together with comm, this makes a fresh item read as a successful conversion until a caller
    ''' overrides them.
    ''' </summary>
    Dim isconv As Boolean = True 'worksheet completely converted
    Dim comm As String = Launcher.GetLocalization("success")

    Public Property worksheet As String
        Get
            Return worksheetName
        End Get
        Set(ByVal value As String)
            worksheetName = value
        End Set
    End Property
    Public Property cell As String
        Get
            Return cellName
        End Get
        Set(ByVal value As String)
            cellName = value
        End Set
    End Property
    Public Property oldformula As String
        Get
            Return oldf
        End Get
        Set(ByVal value As String)
            oldf = value
        End Set
    End Property

    Public Property newformula As String
        Get
            Return newf
        End Get
        Set(value As String)
            newf = value
        End Set
    End Property

    Public Property comment As String
        Get
            Return comm
        End Get
        Set(value As String)
            comm = value
        End Set
    End Property

    Public Property converted As Boolean
        Get
            Return isconv
        End Get
        Set(ByVal value As Boolean)
            isconv = value
        End Set
    End Property
End Class
