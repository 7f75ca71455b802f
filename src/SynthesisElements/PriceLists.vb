Imports BririVel.ChemProject.SynthesisElements

Namespace BririVel.ChemProject.PriceLists

''' <summary>One material of a price list: price per kg and density in g/mL.</summary>
Public Class PriceEntry
    Inherits ElementBase

    Private mName, mCASNo As String
    Private mDensity, mPrice As Single

    Public Sub New(name As String, casNo As String, density As Single, price As Single)
        mName = name
        mCASNo = casNo
        mDensity = density
        mPrice = price
    End Sub

    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            SetField(mName, value, NameOf(Name))
        End Set
    End Property

    Public Property CASNo As String
        Get
            Return mCASNo
        End Get
        Set(value As String)
            SetField(mCASNo, value, NameOf(CASNo))
        End Set
    End Property

    Public Property Density As Single
        Get
            Return mDensity
        End Get
        Set(value As Single)
            SetField(mDensity, value, NameOf(Density))
        End Set
    End Property

    Public Property Price As Single
        Get
            Return mPrice
        End Get
        Set(value As Single)
            SetField(mPrice, value, NameOf(Price))
        End Set
    End Property
End Class

''' <summary>
''' A price list file (.prc), plain XML:
''' &lt;PriceList&gt;&lt;Entry name="" cas="" density="" price=""/&gt;…&lt;/PriceList&gt;
''' </summary>
Public Class PriceList

    Public Enum PriceDBRole
        Primary
        Secondary
        Draft
    End Enum

    Public ReadOnly Property Entries As New ObservableCollection(Of PriceEntry)
    Public ReadOnly Property FilePath As String = ""
    Public ReadOnly Property Role As PriceDBRole
    Public ReadOnly Property HasChanges As Boolean
    ''' <summary>The manager that holds this list; its LastSavePath is where a list without a file is saved.</summary>
    Friend Manager As PriceInterface

    Public Sub New()
        AddHandler Entries.CollectionChanged, AddressOf EntriesChanged
    End Sub

    ''' <summary>Opens a .prc file; throws when it can't be read.</summary>
    Public Sub New(path As String, role As PriceDBRole)
        For Each x In XDocument.Load(path).Root.Elements("Entry")
            Entries.Add(New PriceEntry(x.@name, If(x.@cas, ""), CSng(Val(x.@density)), CSng(Val(x.@price))))
            AddHandler Entries.Last.PropertyChanged, Sub() _HasChanges = True
        Next
        AddHandler Entries.CollectionChanged, AddressOf EntriesChanged
        _FilePath = path
        _Role = role
    End Sub

    Private Sub EntriesChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        _HasChanges = True
        For Each entry As PriceEntry In If(e.NewItems, New ArrayList)
            AddHandler entry.PropertyChanged, Sub() _HasChanges = True
        Next
    End Sub

    ''' <summary>Writes the list to its file; a list without a file asks for one first, and is not written on cancel.</summary>
    Public Sub Save()
        If FilePath = "" AndAlso Not AskFilePath() Then Return
        Dim doc As New XElement("PriceList", From e In Entries Select New XElement("Entry",
            New XAttribute("name", e.Name), New XAttribute("cas", e.CASNo),
            New XAttribute("density", e.Density), New XAttribute("price", e.Price)))
        doc.Save(FilePath)
        _HasChanges = False
    End Sub

    ''' <summary>
    ''' The save dialog, opening in the manager's LastSavePath; the chosen file becomes FilePath and its
    ''' folder LastSavePath. Kept apart so that the library loads without WPF until a list without a file is saved.
    ''' </summary>
    Private Function AskFilePath() As Boolean
        With New Microsoft.Win32.SaveFileDialog
            .Title = "Save Price List ..."
            .FileName = ""
            .Filter = "Price Lists (*.prc)|*.prc"
            .FilterIndex = 1
            .InitialDirectory = Manager?.LastSavePath
            .RestoreDirectory = False
            If .ShowDialog <> True Then Return False
            _FilePath = .FileName
            If Manager IsNot Nothing Then Manager.LastSavePath = IO.Path.GetDirectoryName(.FileName)
        End With
        Return True
    End Function

    ''' <summary>The entry with this CAS number, or else with this name (case-insensitive).</summary>
    Public Function FindEntry(name As String, casNo As String) As PriceEntry
        Return Entries.FirstOrDefault(Function(e) If(casNo <> "", e.CASNo = casNo, String.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase)))
    End Function
End Class

''' <summary>A material whose project price differs from its list price.</summary>
Public Class SyncPriceEntry
    Public ReadOnly Property Material As Material
    Public ReadOnly Property ListPrice As Single
    Public ReadOnly Property ListName As String
    Public Property IsSelected As Boolean = True

    Friend Sub New(mtl As Material, listPrice As Single, listName As String)
        Material = mtl
        Me.ListPrice = listPrice
        Me.ListName = listName
    End Sub

    Public ReadOnly Property MaterialName As String
        Get
            Return Material.Name
        End Get
    End Property

    Public ReadOnly Property CurrentPrice As Single
        Get
            Return Material.Price
        End Get
    End Property
End Class

''' <summary>The three price lists and the project whose prices they serve.</summary>
Public Class PriceInterface

    Private mPrimaryPrices, mSecondaryPrices, mDraftPrices As PriceList

    Public Property PrimaryPrices As PriceList
        Get
            Return mPrimaryPrices
        End Get
        Set(value As PriceList)
            mPrimaryPrices = Held(value)
        End Set
    End Property

    Public Property SecondaryPrices As PriceList
        Get
            Return mSecondaryPrices
        End Get
        Set(value As PriceList)
            mSecondaryPrices = Held(value)
        End Set
    End Property

    Public Property DraftPrices As PriceList
        Get
            Return mDraftPrices
        End Get
        Set(value As PriceList)
            mDraftPrices = Held(value)
        End Set
    End Property

    Public Property CurrentProject As Synthesis
    Public Property LastSavePath As String

    ''' <summary>Makes this the manager of the list.</summary>
    Private Function Held(list As PriceList) As PriceList
        If list IsNot Nothing Then list.Manager = Me
        Return list
    End Function

    ''' <summary>Asks which list a material goes to; selList stays Nothing on cancel.</summary>
    Public Event RequestPriceListSel(sender As Object, ByRef selList As PriceList)

    Private Iterator Function Lists() As IEnumerable(Of (List As PriceList, Name As String))
        If PrimaryPrices IsNot Nothing Then Yield (PrimaryPrices, "Main")
        If SecondaryPrices IsNot Nothing Then Yield (SecondaryPrices, "Additional")
        If DraftPrices IsNot Nothing Then Yield (DraftPrices, "Draft")
    End Function

    ''' <summary>The matching entries of all lists, main list first.</summary>
    Friend Function FindPrices(name As String, casNo As String) As List(Of (Entry As PriceEntry, ListName As String))
        Return (From l In Lists() Let e = l.List.FindEntry(name, casNo) Where e IsNot Nothing Select (e, l.Name)).ToList
    End Function

    ''' <summary>Adds the material to the list the user picks, or updates its entry there.</summary>
    Public Sub AddMaterialToPriceList(mtl As Material)
        Dim selList As PriceList = Nothing
        RaiseEvent RequestPriceListSel(Me, selList)
        If selList Is Nothing Then Return
        Dim entry = selList.FindEntry(mtl.Name, mtl.CASNo)
        If entry Is Nothing Then
            selList.Entries.Add(New PriceEntry(mtl.Name, mtl.CASNo, mtl.Density, mtl.Price))
        Else
            entry.Density = mtl.Density
            entry.Price = mtl.Price
        End If
    End Sub

    ''' <summary>The project's materials whose price differs from the first list that holds them.</summary>
    Public Function GetSynchronizeList() As SyncPriceEntry()
        If CurrentProject Is Nothing Then Return {}
        Return (From m In CurrentProject.AllMaterials() Let f = FindPrices(m.Name, m.CASNo).FirstOrDefault()
                Where f.Entry IsNot Nothing AndAlso f.Entry.Price <> m.Price
                Select New SyncPriceEntry(m, f.Entry.Price, f.ListName)).ToArray
    End Function

    ''' <summary>Applies the list prices of the selected entries; True when any price was changed.</summary>
    Public Function SynchronizeProject(entries As SyncPriceEntry()) As Boolean
        Dim applied = False
        For Each e In entries.Where(Function(x) x.IsSelected)
            e.Material.Price = e.ListPrice
            applied = True
        Next
        Return applied
    End Function
End Class

End Namespace
