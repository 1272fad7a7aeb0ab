''' <summary>
''' Plain data classes form a three-level hierarchy: each OZU holds a list of KZ, and each KZ holds
''' a list of ULes carrying an area figure. mLocation flattens one location into a single row of
''' strings plus a decimal area. nodeOZU and itemOZU hold selection state for a tree, with nodeOZU
''' grouping itemOZU entries in an ObservableCollection, which reports additions and removals. No
''' list here is created up front; each stays Nothing until a caller assigns it.
''' </summary>
Public Class OZU
    Public Property cdOZU As String
    Public Property nameOZU As String
    Public Property kzs As List(Of KZ)
End Class
Public Class KZ
    Public Property nameKZ As String
    Public Property cdKZ As String
    Public Property uls As List(Of ULes)
End Class
Public Class ULes
    Public Property nameULes As String
    Public Property plottage As Decimal
End Class
Public Class mLocation
    Property cdLes As String
    Property nameKZ As String
    Property cdKZ As String
    Property cdOZU As String
    Property nmOZU As String
    Property nameUch As String
    Property Uroch As String
    Property kvart As String
    Property vydel As String
    Property plottage As Decimal
    ''' <summary>
    ''' CDec converts plottage_ using the current culture and throws on an empty or non-numeric
    ''' string.
    ''' </summary>
    Public Sub New(cdLes_ As String, nameKZ_ As String, cdKZ_ As String, nmOZU_ As String, nameUch_ As String, Uroch_ As String, kvart_ As String, vydel_ As String, plottage_ As String)
        cdLes = cdLes_
        nameKZ = nameKZ_
        cdKZ = cdKZ_
        nmOZU = nmOZU_
        nameUch = nameUch_
        Uroch = Uroch_
        kvart = kvart_
        vydel = vydel_
        plottage = CDec(plottage_)
    End Sub
    ''' <summary>
    ''' Leaves the remaining location fields Nothing and plottage at zero.
    ''' </summary>
    Public Sub New(cdLes_ As String, nameKZ_ As String, cdKZ_ As String, nmOZU_ As String)
        cdLes = cdLes_
        nameKZ = nameKZ_
        cdKZ = cdKZ_
        nmOZU = nmOZU_
    End Sub
End Class
Public Class nodeOZU
    Public Property cdOZU As String
    Public Property nameOZU As String
    Public Property items As System.Collections.ObjectModel.ObservableCollection(Of itemOZU)
    ''' <summary>
    ''' The setter stores the value and logs every assignment to the console, even when the value is
    ''' unchanged.
    ''' </summary>
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            _isSelected = value
            Console.WriteLine("selected")
        End Set
    End Property
    Private _isSelected As Boolean
End Class
Public Class itemOZU
    Public Property cdOZU As String
    Public Property nameOZU As String
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            _isSelected = value
            Console.WriteLine("selected")
        End Set
    End Property
    Private _isSelected As Boolean
End Class
