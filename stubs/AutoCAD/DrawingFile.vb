' Stand-in for the .dwg / .dxf file format: the drawing is one plain XML file of the stand-in's own
' (sample and element list in ../README.md). Handles may be left out when writing one by hand.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports AcException = Autodesk.AutoCAD.Runtime.Exception

Namespace Autodesk.AutoCAD.DatabaseServices
    ''' <summary>
    ''' Loads and saves a Database as an XML document. Read finds the file by matching each path
    ''' part without regard to case. It then resets the database with a first free handle one above
    ''' the largest Handle in the file. After that it registers layers, text styles, dim styles,
    ''' plot settings, blocks, each block's entities, layouts and nested dictionaries in that order,
    ''' and applies the Header attributes last. Write emits the same element kinds in the same
    ''' order. It skips the named-object entries for the layout and plot-settings dictionaries,
    ''' since those go out as Layout and PlotSettings elements. Entities other than block references
    ''' keep their source XML and are written back with their current handle and layer.
    ''' </summary>
    Friend Module DrawingFile
        Private Function Attr(e As XElement, name As String, Optional defaultValue As String = "") As String
            Dim a = e.Attribute(name)
            Return If(a Is Nothing, defaultValue, a.Value)
        End Function
        Private Function Num(e As XElement, name As String, defaultValue As Double) As Double
            Return Double.Parse(Attr(e, name, defaultValue.ToString(Globalization.CultureInfo.InvariantCulture)), Globalization.CultureInfo.InvariantCulture)
        End Function
        Private Function Hnd(e As XElement) As Long
            Dim h = Attr(e, "Handle")
            Return If(h = "", 0L, Convert.ToInt64(h, 16))
        End Function
        Private Function Flag(e As XElement, name As String) As Boolean
            Dim v = Attr(e, name).ToLower()
            Return v = "1" OrElse v = "true"
        End Function

        ''' <summary>
        ''' The file that the path names on a Windows host, where "\" separates folders and case does
        ''' not count: each part of the path is looked up without regard to case.
        ''' </summary>
        Friend Function ResolvePath(fileName As String) As String
            Dim full = Path.GetFullPath(fileName.Replace("\", "/"))
            If File.Exists(full) Then Return full
            Dim resolved = Path.GetPathRoot(full)
            For Each part In full.Substring(resolved.Length).Split("/"c)
                Dim match = If(Directory.Exists(resolved), Directory.GetFileSystemEntries(resolved).FirstOrDefault(Function(e) String.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase)), Nothing)
                resolved = If(match, Path.Combine(resolved, part))
            Next
            Return resolved
        End Function

        Public Sub Read(db As Database, fileName As String)
            Dim doc As XDocument
            fileName = ResolvePath(fileName)
            Try
                Using stream = File.OpenRead(fileName)
                    doc = XDocument.Load(stream)
                End Using
            Catch ex As System.Exception
                Throw New AcException(ErrorStatus.FileAccessErr, "Cannot read drawing file " & fileName & ": " & ex.Message)
            End Try
            Dim root = doc.Root
            If root.Name.LocalName <> "Drawing" Then Throw New AcException(ErrorStatus.InvalidDwgVersion, "Not a drawing file: " & fileName)
            ' Handles given in the file are kept, and the tables and new objects get free ones.
            db.Reset(root.Descendants().Select(AddressOf Hnd).DefaultIfEmpty(0).Max() + 1)
            Dim version As DwgVersion = DwgVersion.Current
            [Enum].TryParse(Attr(root, "Version", "AC1032"), version)
            db.SetOriginalVersion(version)

            For Each e In root.Elements("Layer")
                db.Layers.Records.Add(db.Register(New LayerTableRecord With {.Name = Attr(e, "Name")}, Hnd(e)))
            Next
            For Each e In root.Elements("TextStyle")
                db.TextStyles.Records.Add(db.Register(New TextStyleTableRecord With {.Name = Attr(e, "Name"), .TextSize = Num(e, "TextSize", 0)}, Hnd(e)))
            Next
            For Each e In root.Elements("DimStyle")
                Dim ann As AnnotativeStates = AnnotativeStates.False
                [Enum].TryParse(Attr(e, "Annotative", "False"), True, ann)
                db.DimStyles.Records.Add(db.Register(New DimStyleTableRecord With {.Name = Attr(e, "Name"), .Annotative = ann}, Hnd(e)))
            Next
            For Each e In root.Elements("PlotSettings")
                Dim ps = db.Register(New PlotSettings(Flag(e, "ModelType")) With {.PlotSettingsName = Attr(e, "Name")}, Hnd(e))
                ReadValues(e, ps, "Handle", "Name", "ModelType")
                db.PlotSettingsDict.Entries.Add(New KeyValuePair(Of String, DBObject)(ps.PlotSettingsName, ps))
            Next
            ' Blocks first, then their entities, so a block reference can name any block.
            For Each e In root.Elements("Block")
                db.Blocks.Records.Add(db.Register(New BlockTableRecord With {.Name = Attr(e, "Name"), .PathName = Attr(e, "XrefPath"), .Anonymous = Flag(e, "Anonymous")}, Hnd(e)))
            Next
            For Each e In root.Elements("Block")
                Dim btr = CType(db.Blocks.Find(Attr(e, "Name")), BlockTableRecord)
                For Each ent In e.Elements()
                    Dim entity As Entity
                    If ent.Name.LocalName = "BlockReference" Then
                        entity = New BlockReference(New Point3d(Num(ent, "X", 0), Num(ent, "Y", 0), Num(ent, "Z", 0)), db.Blocks(Attr(ent, "Block")))
                    Else
                        entity = New Entity With {.Xml = ent}
                    End If
                    entity.LayerName = Attr(ent, "Layer", "0")
                    btr.Entities.Add(db.Register(entity, Hnd(ent)))
                Next
            Next
            For Each e In root.Elements("Layout")
                Dim lay = db.Register(New Layout With {.LayoutName = Attr(e, "Name"), .PlotSettingsName = Attr(e, "PlotSettings")}, Hnd(e))
                ReadValues(e, lay, "Handle", "Name", "Block", "PlotSettings")
                lay.Block = CType(db.Blocks.Find(Attr(e, "Block")), BlockTableRecord)
                If lay.Block Is Nothing Then Throw New AcException(ErrorStatus.KeyNotFound, "Layout " & lay.LayoutName & " names no block")
                lay.Block.LayoutObj = lay
                lay.ModelType = lay.Block.Name.Equals(BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase)
                db.LayoutDict.Entries.Add(New KeyValuePair(Of String, DBObject)(lay.LayoutName, lay))
            Next
            For Each e In root.Elements("Dictionary")
                ReadDictionary(db, db.NamedObjects, e)
            Next

            Dim header = If(root.Element("Header"), New XElement("Header"))
            db.Tilemode = Attr(header, "Tilemode", "1") <> "0"
            db.AnnotativeDwg = Flag(header, "AnnotativeDwg")
            db.Cannoscale = New AnnotationScale With {.Name = Attr(header, "CannoscaleName", "1:1"), .Scale = Num(header, "Cannoscale", 1)}
            db.Dimscale = Num(header, "Dimscale", 1)
            db.Dimtxt = Num(header, "Dimtxt", 2.5)
            Dim dimStyle = db.DimStyles.Find(Attr(header, "Dimstyle", "Standard"))
            If dimStyle IsNot Nothing Then db.Dimstyle = dimStyle.ObjectId
            Dim textStyle = db.TextStyles.Find(Attr(header, "Dimtxsty", "Standard"))
            If textStyle IsNot Nothing Then db.Dimtxsty = textStyle.ObjectId
            db.Filename = fileName
        End Sub

        Private Sub ReadValues(e As XElement, ps As PlotSettings, ParamArray known As String())
            For Each a In e.Attributes()
                If Not known.Contains(a.Name.LocalName) Then ps.Values(a.Name.LocalName) = a.Value
            Next
        End Sub

        Private Sub ReadDictionary(db As Database, parent As DBDictionary, e As XElement)
            Dim dict = db.Register(New DBDictionary, Hnd(e))
            parent.Entries.Add(New KeyValuePair(Of String, DBObject)(Attr(e, "Name"), dict))
            For Each child In e.Elements("Dictionary")
                ReadDictionary(db, dict, child)
            Next
            For Each x In e.Elements("Xrecord")
                Dim values = x.Elements("Value").Select(Function(v) New TypedValue(CInt(Num(v, "Code", 1)), v.Value)).ToArray()
                dict.Entries.Add(New KeyValuePair(Of String, DBObject)(Attr(x, "Name"), db.Register(New Xrecord With {.Data = New ResultBuffer(values)}, Hnd(x))))
            Next
        End Sub

        Public Sub Write(db As Database, fileName As String, version As DwgVersion)
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim root As New XElement("Drawing", New XAttribute("Version", version.ToString))
            Dim h = Function(o As DBObject) New XAttribute("Handle", o.Handle.ToString)
            root.Add(New XElement("Header",
                New XAttribute("Tilemode", If(db.Tilemode, "1", "0")),
                New XAttribute("AnnotativeDwg", If(db.AnnotativeDwg, "1", "0")),
                New XAttribute("CannoscaleName", db.Cannoscale.Name),
                New XAttribute("Cannoscale", db.Cannoscale.Scale.ToString(inv)),
                New XAttribute("Dimscale", db.Dimscale.ToString(inv)),
                New XAttribute("Dimtxt", db.Dimtxt.ToString(inv)),
                New XAttribute("Dimstyle", If(db.Dimstyle.IsValid, CType(db.Dimstyle.Obj, SymbolTableRecord).Name, "")),
                New XAttribute("Dimtxsty", If(db.Dimtxsty.IsValid, CType(db.Dimtxsty.Obj, SymbolTableRecord).Name, ""))))
            For Each r In db.Layers.Records
                root.Add(New XElement("Layer", h(r), New XAttribute("Name", r.Name)))
            Next
            For Each r As TextStyleTableRecord In db.TextStyles.Records
                root.Add(New XElement("TextStyle", h(r), New XAttribute("Name", r.Name), New XAttribute("TextSize", r.TextSize.ToString(inv))))
            Next
            For Each r As DimStyleTableRecord In db.DimStyles.Records
                root.Add(New XElement("DimStyle", h(r), New XAttribute("Name", r.Name), New XAttribute("Annotative", r.Annotative.ToString)))
            Next
            For Each kv In db.PlotSettingsDict.Entries
                Dim ps = CType(kv.Value, PlotSettings)
                root.Add(New XElement("PlotSettings", h(ps), New XAttribute("Name", kv.Key), New XAttribute("ModelType", If(ps.ModelType, "1", "0")),
                                      ps.Values.Select(Function(v) New XAttribute(v.Key, v.Value))))
            Next
            For Each btr As BlockTableRecord In db.Blocks.Records
                Dim be As New XElement("Block", h(btr), New XAttribute("Name", btr.Name))
                If btr.Anonymous Then be.Add(New XAttribute("Anonymous", "1"))
                If btr.PathName <> "" Then be.Add(New XAttribute("XrefPath", btr.PathName))
                For Each ent In btr.Entities
                    Dim ee As XElement
                    If TypeOf ent Is BlockReference Then
                        Dim br = CType(ent, BlockReference)
                        ee = New XElement("BlockReference", New XAttribute("Block", br.Block.Name),
                                          New XAttribute("X", br.Position.X.ToString(inv)), New XAttribute("Y", br.Position.Y.ToString(inv)), New XAttribute("Z", br.Position.Z.ToString(inv)))
                    Else
                        ee = New XElement(ent.Xml)
                    End If
                    ee.SetAttributeValue("Handle", ent.Handle.ToString)
                    ee.SetAttributeValue("Layer", ent.LayerName)
                    be.Add(ee)
                Next
                root.Add(be)
            Next
            For Each kv In db.LayoutDict.Entries
                Dim lay = CType(kv.Value, Layout)
                root.Add(New XElement("Layout", h(lay), New XAttribute("Name", kv.Key), New XAttribute("Block", lay.Block.Name),
                                      New XAttribute("PlotSettings", lay.PlotSettingsName), lay.Values.Select(Function(v) New XAttribute(v.Key, v.Value))))
            Next
            For Each kv In db.NamedObjects.Entries
                If kv.Value Is db.LayoutDict OrElse kv.Value Is db.PlotSettingsDict Then Continue For
                root.Add(WriteEntry(kv.Key, kv.Value))
            Next
            root.Save(fileName)
        End Sub

        Private Function WriteEntry(name As String, obj As DBObject) As XElement
            If TypeOf obj Is DBDictionary Then
                Return New XElement("Dictionary", New XAttribute("Handle", obj.Handle.ToString), New XAttribute("Name", name),
                                    CType(obj, DBDictionary).Entries.Select(Function(kv) WriteEntry(kv.Key, kv.Value)))
            End If
            Dim data = CType(obj, Xrecord).Data
            Return New XElement("Xrecord", New XAttribute("Handle", obj.Handle.ToString), New XAttribute("Name", name),
                                If(data Is Nothing, {}, data.AsArray()).Select(Function(v) New XElement("Value", New XAttribute("Code", v.TypeCode), v.Value)))
        End Function
    End Module
End Namespace
