' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices namespace: an in-memory drawing
' database with the members that the plug-ins call. A drawing file is the stand-in's own plain XML
' (see DrawingFile.vb and ../README.md). Objects live in the database as soon as they are added;
' a transaction hands them out and does not roll back.
Imports Autodesk.AutoCAD.Geometry
Imports AcException = Autodesk.AutoCAD.Runtime.Exception
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 4
    End Enum

    Public Enum DuplicateRecordCloning
        Ignore = 1
    End Enum

    Public Enum XrefStatus
        NotAnXref = 0
        Resolved = 1
        FileNotFound = 3
    End Enum

    Public Enum AnnotativeStates
        [False] = 0
        [True] = 1
        NotApplicable = 2
    End Enum

    Public Enum DxfCode
        Text = 1
    End Enum

    Public Enum DwgVersion
        AC1024 = 29
        AC1027 = 31
        AC1032 = 33
        Current = 33
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(o As DBObject)
            Obj = o
        End Sub
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.Db IsNot Nothing
            End Get
        End Property
        Public Function GetObject(mode As OpenMode) As DBObject
            ' AutoCAD's ObjectId.GetObject needs a top transaction and throws without one; here it
            ' works at any time. Opening ForWrite leaves the object write-enabled for good,
            ' because no transaction ever ends the open.
            If Not IsValid Then Throw New AcException(ErrorStatus.NullObjectId)
            If mode = OpenMode.ForWrite Then Obj.Writable = True
            Return Obj
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    ''' <summary>
    ''' AutoCAD fills an IdMapping with each source id and its clone. This one holds nothing, and
    ''' DeepCloneObjects and WblockCloneObjects leave it empty.
    ''' </summary>
    Public Class IdMapping
    End Class

    Public MustInherit Class DBObject
        Implements IDisposable
        Friend Db As Database
        Friend HandleValue As Long
        Friend Writable As Boolean

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(If(Db Is Nothing, Nothing, Me))
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return Writable
            End Get
        End Property
        Public Sub UpgradeOpen()
            Writable = True
        End Sub
        ''' <summary>A database-resident object stays in its database.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly Records As New List(Of SymbolTableRecord)

        Friend Function Find(name As String) As SymbolTableRecord
            Return Records.FirstOrDefault(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim rec = Find(name)
                If rec Is Nothing Then Throw New AcException(ErrorStatus.KeyNotFound, "Key not found: " & name)
                Return rec.ObjectId
            End Get
        End Property
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New AcException(ErrorStatus.DuplicateRecordName, "Duplicate record name: " & record.Name)
            Db.Register(record)
            Records.Add(record)
            Return record.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class
    Public Class LayerTable
        Inherits SymbolTable
    End Class
    Public Class TextStyleTable
        Inherits SymbolTable
    End Class
    Public Class DimStyleTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class
    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Public Property TextSize As Double
    End Class
    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
        Public Property Annotative As AnnotativeStates = AnnotativeStates.False
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend ReadOnly Entities As New List(Of Entity)
        Friend Anonymous As Boolean
        Friend LayoutObj As Layout
        ''' <summary>The xref's file; empty for a block that is not an xref.</summary>
        Public Property PathName As String = ""

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Anonymous
            End Get
        End Property
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return PathName <> ""
            End Get
        End Property
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return LayoutObj IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property XrefStatus As XrefStatus
            Get
                If PathName = "" Then Return XrefStatus.NotAnXref
                Dim full = PathName
                ' AutoCAD also searches its support and project paths, and it reports the status
                ' found when the xref was last resolved. Here the file is looked for afresh on
                ' each read, only as given or relative to this drawing's folder.
                If Not Path.IsPathRooted(full) AndAlso Db IsNot Nothing AndAlso Db.Filename <> "" Then full = Path.Combine(Path.GetDirectoryName(Db.Filename), PathName)
                Return If(File.Exists(full), XrefStatus.Resolved, XrefStatus.FileNotFound)
            End Get
        End Property
        Public Function AppendEntity(entity As Entity) As ObjectId
            ' AutoCAD throws when the block is not open for write or the entity is already in a
            ' database; neither case is checked here.
            Db.Register(entity)
            Entities.Add(entity)
            Return entity.ObjectId
        End Function
        ''' <summary>The block references to this block, in every block of the database.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            ' The directOnly and forceValidity arguments are ignored. Only references placed
            ' directly in some block of this database are returned.
            Dim ids As New ObjectIdCollection
            For Each btr As BlockTableRecord In Db.Blocks.Records
                ids.AddRange(From e In btr.Entities Where TypeOf e Is BlockReference AndAlso CType(e, BlockReference).Block Is Me Select e.ObjectId)
            Next
            Return ids
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Any entity; one that the stand-in does not model is kept as the XML it was read from.</summary>
    Public Class Entity
        Inherits DBObject
        Friend Xml As XElement
        Friend LayerName As String = "0"

        Public Property LayerId As ObjectId
            Get
                Return Db.Layers(LayerName)
            End Get
            Set(value As ObjectId)
                If value.IsValid Then LayerName = CType(value.Obj, LayerTableRecord).Name
            End Set
        End Property
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend Block As BlockTableRecord
        Public Property Position As Point3d
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Block = CType(blockTableRecord.Obj, BlockTableRecord)
        End Sub
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return Block.ObjectId
            End Get
        End Property
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
        ''' <summary>Enumerating a dictionary as DictionaryEntry works too, as in AutoCAD.</summary>
        Public Shared Widening Operator CType(entry As DBDictionaryEntry) As DictionaryEntry
            Return New DictionaryEntry(entry.Key, entry.Value)
        End Operator
    End Structure

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)
        Friend ReadOnly Entries As New List(Of KeyValuePair(Of String, DBObject))

        Private Function IndexOf(key As String) As Integer
            Return Entries.FindIndex(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Count
            End Get
        End Property
        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function
        Public Function GetAt(key As String) As ObjectId
            Dim i = IndexOf(key)
            If i < 0 Then Throw New AcException(ErrorStatus.KeyNotFound, "Key not found: " & key)
            Return Entries(i).Value.ObjectId
        End Function
        ''' <summary>Adds the object under key, or replaces the entry that has that key.</summary>
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            If value.Db Is Nothing Then Db.Register(value)
            Dim entry As New KeyValuePair(Of String, DBObject)(key, value)
            Dim i = IndexOf(key)
            ' AutoCAD erases the object stored before under the same key. Here that object is only
            ' dropped from the list, and it stays registered in its database.
            If i < 0 Then Entries.Add(entry) Else Entries(i) = entry
            Return value.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return Entries.Select(Function(e) New DBDictionaryEntry(e.Key, e.Value.ObjectId)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Implements IDisposable
        Private ReadOnly values As New List(Of TypedValue)
        Public Sub New(ParamArray values As TypedValue())
            Me.values.AddRange(values)
        End Sub
        Public Function AsArray() As TypedValue()
            Return values.ToArray()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Xrecord
        Inherits DBObject
        Public Property Data As ResultBuffer
    End Class

    Public Class PlotSettings
        Inherits DBObject
        Public Property PlotSettingsName As String = ""
        Public Property ModelType As Boolean
        ''' <summary>The other plot values (media, device, scale ...), as the drawing file names them.</summary>
        Friend ReadOnly Values As New Dictionary(Of String, String)

        Public Sub New(modelType As Boolean)
            Me.ModelType = modelType
        End Sub
        Public Sub AddToPlotSettingsDictionary(db As Database)
            db.PlotSettingsDict.SetAt(PlotSettingsName, Me)
        End Sub
        Public Overridable Sub CopyFrom(other As DBObject)
            Dim src = CType(other, PlotSettings)
            PlotSettingsName = src.PlotSettingsName
            Values.Clear()
            For Each kv In src.Values
                Values(kv.Key) = kv.Value
            Next
        End Sub
    End Class

    Public Class Layout
        Inherits PlotSettings
        Public Property LayoutName As String = ""
        Friend Block As BlockTableRecord

        Public Sub New()
            MyBase.New(False)
        End Sub
        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                Return Block.ObjectId
            End Get
        End Property
        Public Sub AddToLayoutDictionary(db As Database, blockTableRecordId As ObjectId)
            Block = CType(blockTableRecordId.Obj, BlockTableRecord)
            Block.LayoutObj = Me
            ModelType = Block.Name.Equals(BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase)
            db.LayoutDict.SetAt(LayoutName, Me)
        End Sub
        ''' <summary>Copies the plot settings and the name of the source layout.</summary>
        Public Overrides Sub CopyFrom(other As DBObject)
            MyBase.CopyFrom(other)
            If TypeOf other Is Layout Then LayoutName = CType(other, Layout).LayoutName
        End Sub
    End Class

    Public Class AnnotationScale
        Public Property Name As String = "1:1"
        ''' <summary>Paper units per drawing unit: 1:50 gives 0.02.</summary>
        Public Property Scale As Double = 1
    End Class

    Public Class Transaction
        Implements IDisposable
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False) As DBObject
            ' The openErased argument is ignored, and the transaction keeps no record of what it
            ' opened.
            Return id.GetObject(mode)
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        Public Sub Commit()
        End Sub
        Public Sub Abort()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Database
        Implements IDisposable
        Friend HandSeed As Long = 1
        Friend Blocks As BlockTable
        Friend Layers As LayerTable
        Friend TextStyles As TextStyleTable
        Friend DimStyles As DimStyleTable
        Friend NamedObjects As DBDictionary
        Friend LayoutDict As DBDictionary
        Friend PlotSettingsDict As DBDictionary

        Public Property Filename As String = ""
        Public Property Tilemode As Boolean = True
        Public Property AnnotativeDwg As Boolean
        Public Property Cannoscale As New AnnotationScale
        Public Property Dimscale As Double = 1
        Public Property Dimtxt As Double = 2.5
        Public Property Dimstyle As ObjectId
        Public Property Dimtxsty As ObjectId
        Public Property RetainOriginalThumbnailBitmap As Boolean
        Public ReadOnly Property OriginalFileVersion As DwgVersion = DwgVersion.Current
        Public ReadOnly Property TransactionManager As New TransactionManager

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            Reset()
            ' AutoCAD's default drawing also has *Paper_Space with a Layout1 layout. Here only
            ' layer 0, the Standard text and dimension styles, model space and the Model layout
            ' are made, and noDocument is ignored.
            If buildDefaultDrawing Then
                Layers.Add(New LayerTableRecord With {.Name = "0"})
                Dimtxsty = TextStyles.Add(New TextStyleTableRecord With {.Name = "Standard"})
                Dimstyle = DimStyles.Add(New DimStyleTableRecord With {.Name = "Standard"})
                Dim model = New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace}
                Blocks.Add(model)
                Call New Layout With {.LayoutName = "Model"}.AddToLayoutDictionary(Me, model.ObjectId)
            End If
        End Sub

        Friend Sub Reset(Optional seed As Long = 1)
            HandSeed = seed
            Blocks = Register(New BlockTable)
            Layers = Register(New LayerTable)
            TextStyles = Register(New TextStyleTable)
            DimStyles = Register(New DimStyleTable)
            NamedObjects = Register(New DBDictionary)
            LayoutDict = New DBDictionary
            PlotSettingsDict = New DBDictionary
            NamedObjects.SetAt("ACAD_LAYOUT", LayoutDict)
            NamedObjects.SetAt("ACAD_PLOTSETTINGS", PlotSettingsDict)
        End Sub

        ''' <summary>Makes the object resident here with the next free handle (or the one it was read with).</summary>
        Friend Function Register(Of T As DBObject)(obj As T, Optional handle As Long = 0) As T
            obj.Db = Me
            If handle = 0 Then handle = HandSeed
            obj.HandleValue = handle
            HandSeed = Math.Max(HandSeed, handle + 1)
            Return obj
        End Function

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Blocks.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Layers.ObjectId
            End Get
        End Property
        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return TextStyles.ObjectId
            End Get
        End Property
        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Return DimStyles.ObjectId
            End Get
        End Property
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return NamedObjects.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return LayoutDict.ObjectId
            End Get
        End Property
        Public ReadOnly Property PlotSettingsDictionaryId As ObjectId
            Get
                Return PlotSettingsDict.ObjectId
            End Get
        End Property

        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ' The mode, allowCPConversion and password arguments are ignored.
            DrawingFile.Read(Me, fileName)
        End Sub
        ''' <summary>Reads a .dxf; in the stand-in it holds the same XML as a .dwg. No log is written.</summary>
        Public Sub DxfIn(fileName As String, logFilename As String)
            DrawingFile.Read(Me, fileName)
        End Sub
        ''' <summary>The whole file is read at once, so there is nothing left to load.</summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            DrawingFile.Write(Me, fileName, version)
            Me.Filename = fileName
        End Sub
        Public Function GetSupportedSaveVersions() As DwgVersion()
            Return {DwgVersion.AC1024, DwgVersion.AC1027, DwgVersion.AC1032}
        End Function
        Friend Sub SetOriginalVersion(version As DwgVersion)
            _OriginalFileVersion = version
        End Sub

        ''' <summary>Adds an xref block that names the file; it is resolved against this drawing's folder.</summary>
        Public Function AttachXref(fileName As String, blockName As String) As ObjectId
            Dim btr As New BlockTableRecord With {.Name = blockName, .PathName = fileName}
            Return Blocks.Add(btr)
        End Function

        ''' <summary>Copies the entities into the owner block of this database.</summary>
        Public Sub DeepCloneObjects(identifiers As ObjectIdCollection, ownerId As ObjectId, mapping As IdMapping, deferTranslation As Boolean)
            ' The mapping and deferTranslation arguments are ignored, so the mapping stays empty.
            CloneEntities(identifiers, CType(ownerId.Obj, BlockTableRecord))
        End Sub
        ''' <summary>Copies the entities into the owner block of another database, with the layers
        ''' and blocks they use; a symbol that already exists there is kept.</summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, ownerId As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            ' The cloning argument is ignored, so every mode acts as Ignore does in AutoCAD. The
            ' mapping and deferTranslation arguments are ignored as well.
            CloneEntities(identifiers, CType(ownerId.Obj, BlockTableRecord))
        End Sub

        Private Shared Sub CloneEntities(ids As IEnumerable(Of ObjectId), owner As BlockTableRecord)
            For Each id In ids.ToList()
                owner.AppendEntity(CloneEntity(CType(id.Obj, Entity), owner.Db))
            Next
        End Sub

        Private Shared Function CloneEntity(src As Entity, dest As Database) As Entity
            Dim copy As Entity
            If TypeOf src Is BlockReference Then
                Dim br = CType(src, BlockReference)
                copy = New BlockReference(br.Position, CloneBlock(br.Block, dest).ObjectId)
            Else
                copy = New Entity With {.Xml = New XElement(src.Xml)}
            End If
            copy.LayerName = src.LayerName
            ' A layer missing in the target is created from the name alone. AutoCAD's wblock clone
            ' copies the source layer record itself.
            If Not dest.Layers.Has(src.LayerName) Then dest.Layers.Add(New LayerTableRecord With {.Name = src.LayerName})
            Return copy
        End Function

        Private Shared Function CloneBlock(src As BlockTableRecord, dest As Database) As BlockTableRecord
            Dim existing = CType(dest.Blocks.Find(src.Name), BlockTableRecord)
            If existing IsNot Nothing Then Return existing
            Dim copy As New BlockTableRecord With {.Name = src.Name, .PathName = src.PathName, .Anonymous = src.Anonymous}
            dest.Blocks.Add(copy)
            CloneEntities(src, copy)
            Return copy
        End Function

        Public Shared Operator =(a As Database, b As Database) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As Database, b As Database) As Boolean
            Return a IsNot b
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return obj Is Me
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
