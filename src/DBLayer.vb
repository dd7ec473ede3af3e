Imports ISH
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHLayers
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.BLL.PM.Parameters
Imports ISH.PM.Runtime.ClientInterface
Imports ISH.ISHGeometrics
Imports ISH.ISH2DEngine
Imports System.IO
Imports System.Data.Common
Imports System.Runtime.Serialization.Formatters.Binary
Imports ISH.XMLStructure

''' <summary>
''' Provides static data-access helpers for markup records. Headers in RKV.T_MARKUP_HEADER own layer
''' rows in RKV.T_MARKUP_LAYER through HEADER_UID, and each layer row keeps a gzip-compressed
''' BinaryFormatter payload in DATA. A layer row is either a plain layer (all flags zero) or flagged
''' IS_CHANGE or IS_NEW; change and new-item rows hold one object each, written by SerializeItemData
''' and read back by DeSerializeChangeData. Moving a header into the fixed state through
''' UpdateHeaderState runs FixMarkup, which copies new items into the point or area item tables, and
''' moving it out runs UnFixMarkup, which end-dates them. Every query goes through the ISHDataSource
''' passed to each method and every write through BLL.InsertUpateManager, with further helpers for
''' per-user list view settings and for pruning a caller's camera table.
''' </summary>
Public Class DBLayer

    'Header
    Public Shared Function SelectHeader(ByVal ds As ISHDataSource) As DataTable
        ' Returns every header with the most recent change first; CHDAT is restamped by each
        ' update method in this class, so edited headers move to the top.
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_HEADER ORDER BY CHDAT DESC")
    End Function
    ''' <summary>
    ''' Returns the header rows with the given UID; UpdateHeaderState reads only Rows(0), and only
    ''' after checking that the count is above zero.
    ''' </summary>
    Public Shared Function SelectHeader(ByVal ds As ISHDataSource, ByVal uid As Guid) As DataTable
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_HEADER WHERE [UID]=@uid",
                            ds.GetNewParameter("@uid", uid))
    End Function

    ''' <summary>
    ''' The SQL lowers the GUID text and turns a NULL HEADER_UID into an empty string, so callers
    ''' get a lowercase string comparable with Guid.ToString(), which is also lowercase, and an
    ''' empty string for a layer that has no header.
    ''' </summary>
    Public Shared Function SelectHeaderUidByLayerUid(ByVal ds As ISHDataSource, ByVal layerUid As Guid) As String
        Return ds.GetValue("SELECT lower(isnull(HEADER_UID,'')) FROM RKV.T_MARKUP_LAYER WHERE UID=@layeruid",
                            ds.GetNewParameter("@layeruid", layerUid))
    End Function

    ''' <summary>
    ''' DISTINCT collapses layers that share the same DWG and DWF pair, so each drawing pair appears
    ''' only once in the file lists that UpdateHeaderState puts into its event.
    ''' </summary>
    Public Shared Function SelectAffectedFilesFromHeader(ByVal ds As ISHDataSource, ByVal uid As Guid) As DataTable
        Return ds.RunQuery("SELECT DISTINCT DWG_NAME,DWF_NAME FROM RKV.T_MARKUP_LAYER WHERE [HEADER_UID]=@uid",
                            ds.GetNewParameter("@uid", uid))
    End Function

    ''' <summary>
    ''' Filters by creator (CRUID); userId is an Integer, so the text concatenated into the SQL
    ''' consists only of digits and at most a leading minus sign.
    ''' </summary>
    Public Shared Function SelectHeader(ByVal ds As ISHDataSource, ByVal userId As Integer) As DataTable
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_HEADER WHERE CRUID=" & userId & "  ORDER BY CHDAT DESC")
    End Function

    ''' <summary>
    ''' All three filters use LIKE, so callers may pass SQL wildcards such as % to widen a match.
    ''' The left join yields one row per matching layer, so a header appears once for each of its
    ''' layers that passes. The DWF test runs both the stored name and the argument through the same
    ''' fnGetFileName call, and a NULL DWG_NAME is compared as an empty string, so a '%' pattern
    ''' still matches it.
    ''' </summary>
    Public Shared Function SelectHeader(ByVal ds As ISHDataSource, ByVal dwfname As String, ByVal dwgname As String, ByVal name As String) As DataTable
        Dim strSql As String = "select * from rkv.T_MARKUP_HEADER as head" & vbNewLine
        strSql &= "left join rkv.T_MARKUP_LAYER as layer on head.uid = layer.HEADER_UID" & vbNewLine
        strSql &= "where head.DESCRIPTION like @desc and [dbo].[fnGetFileName](layer.DWF_NAME,'\') like [dbo].[fnGetFileName](@dwf,'\') and isnull(layer.DWG_NAME,'') like @dwg" & vbNewLine
        Return ds.RunQuery(strSql,
                           ds.GetNewParameter("@desc", name),
                           ds.GetNewParameter("@dwf", dwfname),
                           ds.GetNewParameter("@dwg", dwgname))
    End Function

    Public Shared Sub InsertHeader(ByVal ds As ISHDataSource, ByVal uid As Guid,
                                   ByVal description As String,
                                   ByVal userName As String,
                                   ByVal logonName As String,
                                   ByVal userId As Integer,
                                   ByVal state As String,
                                   Optional ByVal filterGewerkID As String = Nothing)
        ' CRDAT equals CHDAT and CRUID equals CHUID on a fresh header; FILTER_GEWERK_ID is passed
        ' as Nothing unless the optional argument is supplied.
        Dim insertMan As New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_HEADER")

        insertMan.AddDataParameter("UID", uid)
        insertMan.AddDataParameter("DESCRIPTION", description)
        insertMan.AddDataParameter("USERNAME", userName)
        insertMan.AddDataParameter("LOGONNAME", logonName)
        insertMan.AddDataParameter("STATE", state)
        insertMan.AddDataParameter("CRDAT", Now)
        insertMan.AddDataParameter("CRUID", userId)
        insertMan.AddDataParameter("CHDAT", Now)
        insertMan.AddDataParameter("CHUID", userId)
        insertMan.AddDataParameter("FILTER_GEWERK_ID", filterGewerkID)
        insertMan.PerformInsert()
    End Sub
    ''' <summary>
    ''' Changes a header's state, copies it to every layer of that header and raises a PM event that
    ''' describes the transition. Both reads happen before any write, so row("STATE") still holds
    ''' the previous state when oldState is built further down. If no header row exists, nothing is
    ''' written and no event is raised.
    ''' </summary>
    Public Shared Sub UpdateHeaderState(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal state As String, ByVal userId As Integer)

        Dim dtHeader As DataTable = SelectHeader(ds, uid)
        Dim dtFiles As DataTable = SelectAffectedFilesFromHeader(ds, uid)

        If (Not dtHeader Is Nothing AndAlso dtHeader.Rows.Count > 0) Then

            ' Leaving the fixed state must first withdraw the items that FixMarkup published, so
            ' the check runs on the stored state before the new one is written. Going from fixed
            ' to fixed runs UnFixMarkup and then FixMarkup, which end-dates the earlier item rows
            ' before inserting fresh ones.
            If ((dtHeader.Rows(0)("STATE")) = MarkupStates.Fixed) Then
                UnFixMarkup(ds, uid, userId)
            End If

            ' Entering the fixed state publishes the header's new items to the item tables; this
            ' runs after any UnFixMarkup above, so withdrawal always comes before republishing.
            If (state = MarkupStates.Fixed) Then
                FixMarkup(ds, uid, userId)
            End If

            Dim insertMan As BLL.InsertUpateManager = New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_HEADER")

            insertMan.AddDataParameter("STATE", state)
            insertMan.AddDataParameter("CHDAT", Now)
            insertMan.AddDataParameter("CHUID", userId)
            insertMan.AddWhereParameter("UID", uid)
            insertMan.PerformUpdate()

            ' The same state, change date and user are written to every layer row of the header by
            ' matching on HEADER_UID, which keeps header and layers in step.
            insertMan = New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER")

            insertMan.AddDataParameter("STATE", state)
            insertMan.AddDataParameter("CHDAT", Now)
            insertMan.AddDataParameter("CHUID", userId)
            insertMan.AddWhereParameter("HEADER_UID", uid)
            insertMan.PerformUpdate()

            Dim row As DataRow = dtHeader.Rows(0)
            Dim strDwfFiles As String = ""
            Dim strDwgFiles As String = ""
            Dim strDwgLink As String = ""

            For Each rowFile In dtFiles.Rows
                strDwfFiles += rowFile("DWF_NAME").ToString() + ", "
                strDwgFiles += rowFile("DWG_NAME").ToString() + ", "
                strDwgLink += "file:///" + rowFile("DWG_NAME").ToString() + ", "
            Next

            ' Drops the trailing ", " (two characters), so "a.dwf, b.dwf, " becomes "a.dwf,
            ' b.dwf". With no affected files the strings stay empty, and the length check keeps
            ' Substring from receiving a length of -2.
            If (strDwfFiles.Length > 0) Then
                strDwfFiles = strDwfFiles.Substring(0, strDwfFiles.Length - 2)
            End If

            If (strDwgFiles.Length > 0) Then
                strDwgFiles = strDwgFiles.Substring(0, strDwgFiles.Length - 2)
            End If

            If (strDwgLink.Length > 0) Then
                strDwgLink = strDwgLink.Substring(0, strDwgLink.Length - 2)
            End If

            ' Both states go through MarkupStates.GetReadableState so the event carries their
            ' readable form; oldState is taken from the header row read before the update.
            Dim newState As String = MarkupStates.GetReadableState(state)
            Dim oldState As String = MarkupStates.GetReadableState(row("STATE"))

            Dim hsc As MarkupHeaderStateChanged = New MarkupHeaderStateChanged(uid.ToString, strDwfFiles, strDwgFiles, newState, oldState, strDwgLink)

            ' The event key is "MarkupHeader_" followed by the header GUID, so every state change
            ' of one header is raised under the same key.
            PMClient.CreateEvent(ds, "Markup", "Markup", "MarkupHeader_" + uid.ToString(), hsc, userId)
        End If


    End Sub
    ''' <summary>
    ''' Renames a header and stamps CHDAT and CHUID; unlike UpdateHeaderState, it leaves the layers,
    ''' the item tables and the events untouched.
    ''' </summary>
    Public Shared Sub UpdateHeaderDescription(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal description As String, ByVal userId As Integer)
        Dim updateMan As New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_HEADER")
        updateMan.AddDataParameter("DESCRIPTION", description)
        updateMan.AddDataParameter("CHDAT", Now)
        updateMan.AddDataParameter("CHUID", userId)
        updateMan.AddWhereParameter("UID", uid)
        updateMan.PerformUpdate()
    End Sub

    'Layer
    Public Shared Function SelectLayer(ByVal ds As ISHDataSource) As DataTable
        ' Rows are grouped by header and then ordered by SORT_NUMBER within each header, which is
        ' the sequence that InsertUpdateChange and InsertUpdateNewItem assign.
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_LAYER ORDER BY HEADER_UID,SORT_NUMBER")
    End Function
    ''' <summary>
    ''' Same ordering as above, restricted to layers created by the given user; the Integer id is
    ''' concatenated as digits only.
    ''' </summary>
    Public Shared Function SelectLayer(ByVal ds As ISHDataSource, ByVal userId As Integer) As DataTable
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_LAYER WHERE CRUID=" & userId & " ORDER BY HEADER_UID,SORT_NUMBER")
    End Function
    Public Shared Function SelectLayerWithoutData(ByVal ds As ISHDataSource, ByVal dwgName As String) As DataTable
        Dim strSql As String = "SELECT [UID],[HEADER_UID],[DWG_NAME],[DWF_NAME],[LAYER_NAME],[STATE],[CRDAT],[CRUID],[CHDAT],[CHUID],[IS_CHANGE],[IS_COPY],[IS_NEW],[COMMENT],[SORT_NUMBER] FROM RKV.T_MARKUP_LAYER" & vbNewLine
        If dwgName <> String.Empty Then
            strSql &= "WHERE [DWG_NAME]=@dwgname" + vbNewLine
        End If
        strSql &= " ORDER BY HEADER_UID,SORT_NUMBER"
        Return ds.RunQuery(strSql, ds.GetNewParameter("@dwgname", dwgName & ""))
    End Function
    ''' <summary>
    ''' Uses the same column list but always restricts to the creator; the DWG filter is added only
    ''' for a non-empty name, while both parameters are passed in every case.
    ''' </summary>
    Public Shared Function SelectLayerWithoutData(ByVal ds As ISHDataSource, ByVal userId As Integer, ByVal dwgName As String) As DataTable
        Dim strSql As String = "SELECT [UID],[HEADER_UID],[DWG_NAME],[DWF_NAME],[LAYER_NAME],[STATE],[CRDAT],[CRUID],[CHDAT],[CHUID],[IS_CHANGE],[IS_COPY],[IS_NEW],[COMMENT],[SORT_NUMBER] FROM RKV.T_MARKUP_LAYER" & vbNewLine
        If dwgName <> String.Empty Then
            strSql &= "WHERE [DWG_NAME]=@dwgname AND CRUID=@cruid" + vbNewLine
        Else
            strSql &= "WHERE CRUID=@cruid" + vbNewLine
        End If
        strSql &= " ORDER BY HEADER_UID,SORT_NUMBER"

        Return ds.RunQuery(strSql, ds.GetNewParameter("@dwgname", dwgName & ""),
                                   ds.GetNewParameter("@cruid", userId))
    End Function
    ''' <summary>
    ''' Returns every layer of one header with no ORDER BY, so row order is whatever the database
    ''' returns; FixMarkup, UnFixMarkup and CleanCamPoints scan all of these rows.
    ''' </summary>
    Public Shared Function SelectLayer(ByVal ds As ISHDataSource, ByVal headerUid As Guid) As DataTable
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_LAYER WHERE HEADER_UID=@headeruid",
                            ds.GetNewParameter("@headeruid", headerUid))
    End Function

    ''' <summary>
    ''' The left join keeps a header that has no layers, returning it as one row whose layer columns
    ''' are NULL; SELECT * returns the columns of both tables, including both UID columns.
    ''' </summary>
    Public Shared Function SelectHeaderAndLayer(ByVal ds As ISHDataSource, ByVal headerUid As Guid) As DataTable

        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_HEADER as h left join RKV.T_MARKUP_LAYER as l on h.UID = l.HEADER_UID WHERE h.UID=@headeruid",
                            ds.GetNewParameter("@headeruid", headerUid))


    End Function

    ''' <summary>
    ''' Fetches one layer by its UID; SelectLayerByUid below runs exactly the same query.
    ''' </summary>
    Public Shared Function SelectLayerByLayerUid(ByVal ds As ISHDataSource, ByVal layerUid As Guid) As DataTable
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_LAYER WHERE UID=@layeruid",
                            ds.GetNewParameter("@layeruid", layerUid))
    End Function
    Public Shared Function SelectLayerByUid(ByVal ds As ISHDataSource, ByVal layerUid As Guid) As DataTable
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_LAYER WHERE UID=@layeruid",
                ds.GetNewParameter("@layeruid", layerUid))
    End Function

    ''' <summary>
    ''' Returns only plain layers, excluding rows flagged as change, copy or new. A row matches on
    ''' an exact DWG name or on the DWF name after both sides pass through fnGetFileName, so either
    ''' identifier is enough. Nothing arguments become "" through &amp; "".
    ''' </summary>
    Public Shared Function SelectLayerByDwgOrDwfName(ByVal ds As ISHDataSource, ByVal dwgName As String, ByVal dwfName As String) As DataTable
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_LAYER WHERE IS_CHANGE = 0 AND IS_COPY = 0 AND IS_NEW = 0 AND (DWG_NAME=@dwgname OR [dbo].[fnGetFileName](DWF_NAME,'\')=[dbo].[fnGetFileName](@dwfname,'\'))",
                           ds.GetNewParameter("@dwgname", dwgName & ""),
                           ds.GetNewParameter("@dwfname", dwfName & ""))
    End Function
    ''' <summary>
    ''' Applies the same plain-layer match limited to one header; the parameters are collected in a
    ''' list and passed to RunQuery as an array.
    ''' </summary>
    Public Shared Function SelectLayerByDwgOrDwfName(ByVal ds As ISHDataSource, ByVal headerUid As Guid, ByVal dwgName As String, ByVal dwfName As String) As DataTable
        Dim strSql As String = "SELECT * FROM RKV.T_MARKUP_LAYER WHERE IS_CHANGE = 0 AND IS_COPY = 0 AND IS_NEW = 0 AND (DWG_NAME=@dwgname OR [dbo].[fnGetFileName](DWF_NAME,'\')=[dbo].[fnGetFileName](@dwfname,'\')) AND HEADER_UID=@headeruid"
        Dim parameters As List(Of DbParameter) = New List(Of DbParameter)()
        parameters.Add(ds.GetNewParameter("@dwgname", dwgName & ""))
        parameters.Add(ds.GetNewParameter("@dwfname", dwfName & ""))
        parameters.Add(ds.GetNewParameter("@headeruid", headerUid))
        Return ds.RunQuery(strSql, parameters.ToArray())
    End Function
    ''' <summary>
    ''' Upserts by layer UID. A missing row is inserted with all columns, while an existing row only
    ''' gets new DATA and a fresh CHDAT and CHUID through UpdateLayerData, so header, names and
    ''' state passed here are ignored on update.
    ''' </summary>
    Public Shared Sub InsertUpdateLayer(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal headerUid As Guid,
                    ByVal dwgName As String, ByVal dwfName As String, ByVal layerName As String, ByVal data() As Byte, ByVal state As String, ByVal userId As Int16)
        If Not LayerExists(ds, uid) Then
            Dim insertMan As BLL.InsertUpateManager = New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER")
            insertMan.AddDataParameter("UID", uid)
            insertMan.AddDataParameter("HEADER_UID", headerUid)
            insertMan.AddDataParameter("DWG_NAME", dwgName)
            insertMan.AddDataParameter("DWF_NAME", dwfName)
            insertMan.AddDataParameter("LAYER_NAME", layerName)
            insertMan.AddDataParameter("DATA", data)
            insertMan.AddDataParameter("STATE", state)
            insertMan.AddDataParameter("CRDAT", Now)
            insertMan.AddDataParameter("CRUID", userId)
            insertMan.AddDataParameter("CHDAT", Now)
            insertMan.AddDataParameter("CHUID", userId)
            insertMan.PerformInsert()
        Else
            UpdateLayerData(ds, uid, data, userId)
        End If
    End Sub
    ''' <summary>
    ''' Also writes the IS_CHANGE, IS_COPY and IS_NEW flags, COMMENT and SORT_NUMBER on insert, with
    ''' the sort number supplied by the caller, unlike InsertUpdateChange and InsertUpdateNewItem,
    ''' which derive it. On update only DATA and the change stamp are written, as in the overload
    ''' above.
    ''' </summary>
    Public Shared Sub InsertUpdateLayer(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal headerUid As Guid,
            ByVal dwgName As String, ByVal dwfName As String, ByVal layerName As String, ByVal data() As Byte, ByVal state As String, ByVal userId As Int16,
            ByVal isChange As Boolean, ByVal isCopy As Boolean, ByVal isNew As Boolean,
            ByVal comment As String, ByVal sort As Integer)
        If Not LayerExists(ds, uid) Then
            Dim insertMan As BLL.InsertUpateManager = New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER")
            insertMan.AddDataParameter("UID", uid)
            insertMan.AddDataParameter("HEADER_UID", headerUid)
            insertMan.AddDataParameter("DWG_NAME", dwgName)
            insertMan.AddDataParameter("DWF_NAME", dwfName)
            insertMan.AddDataParameter("LAYER_NAME", layerName)
            insertMan.AddDataParameter("DATA", data)
            insertMan.AddDataParameter("STATE", state)
            insertMan.AddDataParameter("CRDAT", Now)
            insertMan.AddDataParameter("CRUID", userId)
            insertMan.AddDataParameter("CHDAT", Now)
            insertMan.AddDataParameter("CHUID", userId)
            insertMan.AddDataParameter("IS_CHANGE", isChange)
            insertMan.AddDataParameter("IS_COPY", isCopy)
            insertMan.AddDataParameter("IS_NEW", isNew)
            insertMan.AddDataParameter("COMMENT", comment)
            insertMan.AddDataParameter("SORT_NUMBER", sort)
            insertMan.PerformInsert()
        Else
            UpdateLayerData(ds, uid, data, userId)
        End If
    End Sub
    ''' <summary>
    ''' Serves as the update path for every InsertUpdate method when the row already exists; it
    ''' replaces the payload and stamps CHDAT and CHUID.
    ''' </summary>
    Public Shared Sub UpdateLayerData(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal data() As Byte, ByVal userId As Integer)
        Dim updateMan As New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER")
        updateMan.AddDataParameter("DATA", data)
        updateMan.AddDataParameter("CHDAT", Now)
        updateMan.AddDataParameter("CHUID", userId)
        updateMan.AddWhereParameter("UID", uid)
        updateMan.PerformUpdate()
    End Sub
    ''' <summary>
    ''' Sets the state of a single layer by UID, without touching its header or the item tables,
    ''' unlike UpdateHeaderState.
    ''' </summary>
    Public Shared Sub UpdateLayerState(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal state As String, ByVal userId As Integer)
        Dim updateMan As New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER")
        updateMan.AddDataParameter("STATE", state)
        updateMan.AddDataParameter("CHDAT", Now)
        updateMan.AddDataParameter("CHUID", userId)
        updateMan.AddWhereParameter("UID", uid)
        updateMan.PerformUpdate()
    End Sub
    ''' <summary>
    ''' Renames the DWG of one layer; the DWG and DWF lookups above match on this column, so a
    ''' renamed layer moves to the new drawing's results.
    ''' </summary>
    Public Shared Sub UpdateLayerDwgName(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal dwgName As String, ByVal userId As Integer)
        Dim updateMan As New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER")
        updateMan.AddDataParameter("DWG_NAME", dwgName)
        updateMan.AddDataParameter("CHDAT", Now)
        updateMan.AddDataParameter("CHUID", userId)
        updateMan.AddWhereParameter("UID", uid)
        updateMan.PerformUpdate()
    End Sub
    ''' <summary>
    ''' Sets the state of every layer of a header, matching on HEADER_UID, which is the same write
    ''' that UpdateHeaderState makes after changing the header.
    ''' </summary>
    Public Shared Sub UpdateLayerStateByHeaderUid(ByVal ds As ISHDataSource, ByVal headerUid As Guid, ByVal state As String, ByVal userId As Integer)
        Dim updateMan As New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER")
        updateMan.AddDataParameter("STATE", state)
        updateMan.AddDataParameter("CHDAT", Now)
        updateMan.AddDataParameter("CHUID", userId)
        updateMan.AddWhereParameter("HEADER_UID", headerUid)
        updateMan.PerformUpdate()
    End Sub

    ''' <summary>
    ''' Counts rows with the UID and compares the scalar from GetValue with zero; the InsertUpdate
    ''' methods call this first to choose between insert and update.
    ''' </summary>
    Public Shared Function LayerExists(ByVal ds As ISHDataSource, ByVal uid As Guid) As Boolean
        Return ds.GetValue("SELECT Count(*) FROM RKV.T_MARKUP_LAYER WHERE UID=@uid",
                           ds.GetNewParameter("@uid", uid)) > 0

    End Function

    ''' <summary>
    ''' Deletes one layer row outright, whereas the item tables are only end-dated by
    ''' DeleteFromItemsTable.
    ''' </summary>
    Public Shared Sub DeleteMarkupItemLayer(ByVal ds As ISHDataSource, ByVal uid As Guid)
        ds.ExcecuteNonQuery("DELETE FROM RKV.T_MARKUP_LAYER WHERE [UID]=@uid", ds.GetNewParameter("@uid", uid))
    End Sub

    ''' <summary>
    ''' Deletes only those layers of the header whose STATE equals the given value; layers of the
    ''' same header in other states remain.
    ''' </summary>
    Public Shared Sub DeleteMarkupItemLayer(ByVal ds As ISHDataSource, ByVal headerUid As Guid, ByVal state As String)
        ds.ExcecuteNonQuery("DELETE FROM RKV.T_MARKUP_LAYER WHERE [HEADER_UID]=@huid and [STATE]=@state", ds.GetNewParameter("@huid", headerUid), ds.GetNewParameter("@state", state))
    End Sub

    'Layer Data Serialisation
    Public Shared Function DeserialzeLayerData(ByVal data() As Byte) As ArrayList
        ' Reverses SerializeLayerData. The binder is set before Deserialize so that type
        ' resolution goes through MarkupSerializationBinder, and the resulting ArrayList holds the
        ' ISHLayer at index 0 followed by its graph objects.
        Dim bf As BinaryFormatter = New BinaryFormatter()
        bf.Binder = New MarkupSerializationBinder()

        Dim bytes As Byte() = Ionic.Zlib.GZipStream.UncompressBuffer(data)

        Dim stream As MemoryStream = New MemoryStream(bytes)
        Dim lst As ArrayList = bf.Deserialize(stream)
        Return lst
    End Function
    Public Shared Function SerializeLayerData(ByVal layer As ISHLayer, ByVal ParamArray elements() As ISHGBase) As Byte()
        ' Packs the layer and its objects into one ArrayList, layer first, serializes it and gzips
        ' the bytes for the DATA column; a layer with three objects gives a four-entry list. When
        ' elements is Nothing or empty, it returns Nothing and no payload is produced.
        If Not elements Is Nothing AndAlso elements.Length > 0 Then
            Dim bf As BinaryFormatter = New BinaryFormatter()
            Dim stream As MemoryStream = New MemoryStream()

            Dim lstData As ArrayList = New ArrayList()

            lstData.Add(layer)
            lstData.AddRange(elements)

            bf.Serialize(stream, lstData)
            stream.Position = 0
            Return Ionic.Zlib.GZipStream.CompressBuffer(stream.ToArray())
        End If

        Return Nothing
    End Function
    Public Shared Function SerializeLayerData(ByVal layer As ISHLayer, ByVal graphDoc As ISHGDocument) As Byte()
        ' Picks the document's graph objects whose LayerName equals layer.Name and passes them on
        ' as the ParamArray, so a layer with no matching objects yields Nothing.
        Return SerializeLayerData(layer, (From Baseobject As ISHGBase In graphDoc.GraphObjects Select Baseobject Where Baseobject.LayerName = layer.Name).ToArray())
    End Function


    'MarkupChanges
    Public Shared Function SelectChange(ByVal ds As ISHDataSource, ByVal headerUid As Guid, ByVal layerStates() As String) As DataTable
        ' Selects the change rows of one header, optionally limited to given states, and gives
        ' each state its own parameter. States {"A","B"} add @state0 and @state1 and the clause "
        ' AND STATE IN (@state0,@state1)", while Nothing or an empty array adds no state filter.
        Dim strSql As String = "Select * FROM RKV.T_MARKUP_LAYER WHERE IS_CHANGE <> 0 And HEADER_UID=@headeruid" + vbNewLine
        Dim parameters As List(Of DbParameter) = New List(Of DbParameter)()
        parameters.Add(ds.GetNewParameter("@headeruid", headerUid))

        If layerStates IsNot Nothing AndAlso layerStates.Length > 0 Then
            Dim stateNames As New List(Of String)
            For i As Integer = 0 To layerStates.Length - 1
                stateNames.Add("@state" & i)
                parameters.Add(ds.GetNewParameter("@state" & i, layerStates(i) & ""))
            Next
            strSql &= " AND STATE IN (" + String.Join(",", stateNames) + ")" + vbNewLine
        End If

        ' ORDER BY has to follow the optional state clause, so it is appended last; the earlier
        ' fragments end with vbNewLine so the clauses stay apart.
        strSql &= "ORDER BY SORT_NUMBER"

        Return ds.RunQuery(strSql, parameters.ToArray())
    End Function
    ''' <summary>
    ''' Works like SelectChange, but across all headers, matching the DWG name or the DWF name
    ''' through fnGetFileName instead of a header UID.
    ''' </summary>
    Public Shared Function SelectChangeByDwgOrDwfName(ByVal ds As ISHDataSource, ByVal dwgName As String, ByVal dwfName As String, ByVal layerStates() As String) As DataTable
        Dim strSql As String = "Select * FROM RKV.T_MARKUP_LAYER WHERE IS_CHANGE <> 0 And (DWG_NAME=@dwgname Or [dbo].[fnGetFileName](DWF_NAME,'\')=[dbo].[fnGetFileName](@dwfname,'\'))" + vbNewLine
        Dim parameters As List(Of DbParameter) = New List(Of DbParameter)()
        parameters.Add(ds.GetNewParameter("@dwgname", dwgName & ""))
        parameters.Add(ds.GetNewParameter("@dwfname", dwfName & ""))

        If layerStates IsNot Nothing AndAlso layerStates.Length > 0 Then
            Dim stateNames As New List(Of String)
            For i As Integer = 0 To layerStates.Length - 1
                stateNames.Add("@state" & i)
                parameters.Add(ds.GetNewParameter("@state" & i, layerStates(i) & ""))
            Next
            strSql &= " AND STATE IN (" + String.Join(",", stateNames) + ")" + vbNewLine
        End If

        strSql &= "ORDER BY SORT_NUMBER"

        Return ds.RunQuery(strSql, parameters.ToArray())
    End Function
    ''' <summary>
    ''' Combines both filters, one header and a DWG or DWF match, with the optional state list built
    ''' the same way.
    ''' </summary>
    Public Shared Function SelectChangeByDwgOrDwfName(ByVal ds As ISHDataSource, ByVal headerUid As Guid, ByVal dwgName As String, ByVal dwfName As String, ByVal layerStates() As String) As DataTable
        Dim strSql As String = "SELECT * FROM RKV.T_MARKUP_LAYER WHERE IS_CHANGE <> 0 AND (DWG_NAME=@dwgname OR [dbo].[fnGetFileName](DWF_NAME,'\')=[dbo].[fnGetFileName](@dwfname,'\')) AND HEADER_UID=@headeruid" + vbNewLine

        Dim parameters As List(Of DbParameter) = New List(Of DbParameter)()
        parameters.Add(ds.GetNewParameter("@dwgname", dwgName & ""))
        parameters.Add(ds.GetNewParameter("@dwfname", dwfName & ""))
        parameters.Add(ds.GetNewParameter("@headeruid", headerUid))

        If layerStates IsNot Nothing AndAlso layerStates.Length > 0 Then
            Dim stateNames As New List(Of String)
            For i As Integer = 0 To layerStates.Length - 1
                stateNames.Add("@state" & i)
                parameters.Add(ds.GetNewParameter("@state" & i, layerStates(i) & ""))
            Next
            strSql &= " AND STATE IN (" + String.Join(",", stateNames) + ")" + vbNewLine
        End If

        strSql &= "ORDER BY SORT_NUMBER"

        Return ds.RunQuery(strSql, parameters.ToArray())
    End Function
    ''' <summary>
    ''' Upserts a change row. A new row is flagged IS_CHANGE and placed after every existing layer
    ''' row of the header, while an existing row only gets its DATA replaced through
    ''' UpdateLayerData.
    ''' </summary>
    Public Shared Sub InsertUpdateChange(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal headerUid As Guid,
                    ByVal dwgName As String, ByVal dwfName As String, ByVal layerName As String, ByVal data() As Byte, ByVal state As String, ByVal userId As Int16)

        If Not LayerExists(ds, uid) Then
            ' ISNULL turns the MAX of a header with no layers into 0, so its first row gets 1; if
            ' the highest SORT_NUMBER among all the header's rows (plain, change or new) is 4,
            ' this row gets 5.
            Dim sortNumber As Integer = ds.GetValue("SELECT ISNULL(MAX(SORT_NUMBER),0) FROM RKV.T_MARKUP_LAYER WHERE HEADER_UID=@headeruid",
                                                    ds.GetNewParameter("headeruid", headerUid))
            sortNumber += 1
            Dim insertMan As BLL.InsertUpateManager = New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER")
            insertMan.AddDataParameter("UID", uid)
            insertMan.AddDataParameter("HEADER_UID", headerUid)
            insertMan.AddDataParameter("DWG_NAME", dwgName)
            insertMan.AddDataParameter("DWF_NAME", dwfName)
            insertMan.AddDataParameter("LAYER_NAME", layerName)
            insertMan.AddDataParameter("DATA", data)
            insertMan.AddDataParameter("STATE", state)
            insertMan.AddDataParameter("IS_CHANGE", True)
            insertMan.AddDataParameter("SORT_NUMBER", sortNumber)
            insertMan.AddDataParameter("CRDAT", Now)
            insertMan.AddDataParameter("CRUID", userId)
            insertMan.AddDataParameter("CHDAT", Now)
            insertMan.AddDataParameter("CHUID", userId)
            insertMan.PerformInsert()
        Else
            UpdateLayerData(ds, uid, data, userId)
        End If
    End Sub
    'MarkupNewItem 
    Public Shared Function SelectNewItem(ByVal ds As ISHDataSource, ByVal headerUid As Guid) As DataTable
        ' Returns the new-item rows of one header in SORT_NUMBER order, which follows their
        ' insertion order through InsertUpdateNewItem.
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_LAYER WHERE IS_NEW <> 0 AND HEADER_UID=@headeruid ORDER BY SORT_NUMBER",
                          ds.GetNewParameter("@headeruid", headerUid))
    End Function
    ''' <summary>
    ''' Returns new-item rows of any header that match the drawing by DWG name or by DWF name
    ''' through fnGetFileName.
    ''' </summary>
    Public Shared Function SelectNewItemByDwgOrDwfName(ByVal ds As ISHDataSource, ByVal dwgName As String, ByVal dwfName As String) As DataTable
        Return ds.RunQuery("SELECT * FROM RKV.T_MARKUP_LAYER WHERE IS_NEW <> 0 AND (DWG_NAME=@dwgname OR [dbo].[fnGetFileName](DWF_NAME,'\')=[dbo].[fnGetFileName](@dwfname,'\')) ORDER BY SORT_NUMBER",
                          ds.GetNewParameter("@dwgname", dwgName & ""),
                          ds.GetNewParameter("@dwfname", dwfName & ""))
    End Function
    ''' <summary>
    ''' Applies the same drawing match as above, limited to one header, with the parameters
    ''' collected in a list.
    ''' </summary>
    Public Shared Function SelectNewItemByDwgOrDwfName(ByVal ds As ISHDataSource, ByVal headerUid As Guid, ByVal dwgName As String, ByVal dwfName As String) As DataTable
        Dim strSql As String = "SELECT * FROM RKV.T_MARKUP_LAYER WHERE IS_NEW <> 0 AND  HEADER_UID=@headeruid AND (DWG_NAME=@dwgname OR [dbo].[fnGetFileName](DWF_NAME,'\')=[dbo].[fnGetFileName](@dwfname,'\')) ORDER BY SORT_NUMBER"
        Dim parameters As List(Of DbParameter) = New List(Of DbParameter)()
        parameters.Add(ds.GetNewParameter("@dwgname", dwgName & ""))
        parameters.Add(ds.GetNewParameter("@dwfname", dwfName & ""))
        parameters.Add(ds.GetNewParameter("@headeruid", headerUid))

        Return ds.RunQuery(strSql, parameters.ToArray())
    End Function
    ''' <summary>
    ''' Mirrors InsertUpdateChange but flags the row IS_NEW instead; both draw from the same
    ''' per-header SORT_NUMBER sequence, so change and new-item rows interleave in insertion order.
    ''' </summary>
    Public Shared Sub InsertUpdateNewItem(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal headerUid As Guid,
                    ByVal dwgName As String, ByVal dwfName As String, ByVal layerName As String, ByVal data() As Byte, ByVal state As String, ByVal userId As Int16)

        If Not LayerExists(ds, uid) Then
            Dim sortNumber As Integer = ds.GetValue("SELECT ISNULL(MAX(SORT_NUMBER),0) FROM RKV.T_MARKUP_LAYER WHERE HEADER_UID=@headeruid",
                                                    ds.GetNewParameter("headeruid", headerUid))
            sortNumber += 1
            Dim insertMan As BLL.InsertUpateManager = New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER")
            insertMan.AddDataParameter("UID", uid)
            insertMan.AddDataParameter("HEADER_UID", headerUid)
            insertMan.AddDataParameter("DWG_NAME", dwgName)
            insertMan.AddDataParameter("DWF_NAME", dwfName)
            insertMan.AddDataParameter("LAYER_NAME", layerName)
            insertMan.AddDataParameter("DATA", data)
            insertMan.AddDataParameter("STATE", state)
            insertMan.AddDataParameter("IS_NEW", True)
            insertMan.AddDataParameter("SORT_NUMBER", sortNumber)
            insertMan.AddDataParameter("CRDAT", Now)
            insertMan.AddDataParameter("CRUID", userId)
            insertMan.AddDataParameter("CHDAT", Now)
            insertMan.AddDataParameter("CHUID", userId)
            insertMan.PerformInsert()
        Else
            UpdateLayerData(ds, uid, data, userId)
        End If
    End Sub

    Public Shared Function SelectAllDataByDwgOrDwfName(ByVal ds As ISHDataSource, ByVal dwgName As String, ByVal dwfName As String) As DataTable
        ' Returns every layer row of a drawing whatever its flags, matched by DWG name or by DWF
        ' name through fnGetFileName, ordered by SORT_NUMBER across all headers.
        Dim strSql As String = "Select * FROM RKV.T_MARKUP_LAYER WHERE (DWG_NAME=@dwgname Or [dbo].[fnGetFileName](DWF_NAME,'\')=[dbo].[fnGetFileName](@dwfname,'\')) ORDER BY SORT_NUMBER"
        Return ds.RunQuery(strSql,
                           ds.GetNewParameter("@dwgname", dwgName & ""),
                           ds.GetNewParameter("@dwfname", dwfName & ""))
    End Function

    Public Shared Function SerializeItemData(ByVal item As Object) As Byte()
        ' Serializes a single object and gzips it; DeSerializeChangeData reverses this, and
        ' FixMarkup expects a MarkupChange or MarkupNewItem back.
        Dim bf As BinaryFormatter = New BinaryFormatter()
        Dim stream As MemoryStream = New MemoryStream()
        bf.Serialize(stream, item)
        Return Ionic.Zlib.GZipStream.CompressBuffer(stream.ToArray())
    End Function
    Public Shared Function DeSerializeChangeData(ByVal data() As Byte) As Object
        ' Gunzips into a MemoryStream that Using disposes and deserializes through
        ' MarkupSerializationBinder; the caller checks the returned type, as FixMarkup does with
        ' TypeOf.
        Dim bf As BinaryFormatter = New BinaryFormatter()
        Dim obj As Object = Nothing
        Using stream As MemoryStream = New MemoryStream(Ionic.Zlib.GZipStream.UncompressBuffer(data))
            bf.Binder = New MarkupSerializationBinder()
            obj = bf.Deserialize(stream)
        End Using

        Return obj
    End Function

    'Fixing Markup
    Public Shared Sub FixMarkup(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal userId As Integer)

        ' Publishes a header's new items in three passes over the same rows, and the pass order
        ' matters. Pass one indexes new items by GraphObject.Name; pass two records deleted
        ' changes and end-dates any item-table row of a same-named new item; pass three inserts
        ' the new items that no deletion names. A new item "Cam1" with a deleted change for "Cam1"
        ' therefore gives one DeleteFromItemsTable call and no insert.
        Dim dictChanges As New Dictionary(Of String, MarkupChange)
        Dim dictItems As New Dictionary(Of String, MarkupNewItem)
        Dim dtLayer As DataTable = SelectLayer(ds, uid)

        For Each row In dtLayer.Rows
            If row("IS_NEW") = True Then
                Dim obj As Object = DeSerializeChangeData(row("DATA"))
                If TypeOf obj Is MarkupNewItem Then
                    Dim item As MarkupNewItem = obj
                    ' When two new-item rows share a name, the first one read is indexed; the
                    ' others are still inserted in pass three unless a deletion names them.
                    If Not dictItems.ContainsKey(item.GraphObject.Name) Then
                        dictItems.Add(item.GraphObject.Name, item)
                    End If
                End If
            End If
        Next

        For Each row In dtLayer.Rows
            If row("IS_CHANGE") = True Then
                Dim obj As Object = DeSerializeChangeData(row("DATA"))
                If TypeOf obj Is MarkupChange Then
                    Dim change As MarkupChange = obj
                    If change.IsDeleted Then
                        If Not dictChanges.ContainsKey(change.GraphObject.Name) Then
                            dictChanges.Add(change.GraphObject.Name, change)
                        End If
                        ' The item-table row is located through the new item's ID, which
                        ' InsertIntoItemsTable wrote into METADATA; the change's GraphObject only
                        ' selects the point or area table.
                        If dictItems.ContainsKey(change.GraphObject.Name) Then
                            Dim item As MarkupNewItem = dictItems(change.GraphObject.Name)
                            DeleteFromItemsTable(ds, change.GraphObject, row("DWG_NAME").ToString(), item.ID)
                        End If
                    End If
                End If
            End If
        Next

        For Each row In dtLayer.Rows
            If row("IS_NEW") = True Then
                Dim obj As Object = DeSerializeChangeData(row("DATA"))
                If TypeOf obj Is MarkupNewItem Then
                    Dim item As MarkupNewItem = obj

                    ' Skips any new item whose name has a deleted change, so an item that was both
                    ' added and deleted in this markup is not inserted.
                    If Not dictChanges.ContainsKey(item.GraphObject.Name) Then
                        InsertIntoItemsTable(ds, item.GraphObject, row("DWG_NAME").ToString, item.ID)
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Withdraws what FixMarkup published by end-dating the item-table row tagged with each
    ''' new-item row's ID. Change rows fall into the empty first branch and are left alone, so a row
    ''' flagged both IS_CHANGE and IS_NEW is skipped as well.
    ''' </summary>
    Public Shared Sub UnFixMarkup(ByVal ds As ISHDataSource, ByVal uid As Guid, ByVal userId As Integer)

        Dim dtLayer As DataTable = SelectLayer(ds, uid)

        For Each row In dtLayer.Rows
            If row("IS_CHANGE") = True Then
            ElseIf row("IS_NEW") = True Then
                Dim obj As Object = DeSerializeChangeData(row("DATA"))
                If TypeOf obj Is MarkupNewItem Then
                    Dim item As MarkupNewItem = obj
                    DeleteFromItemsTable(ds, item.GraphObject, row("DWG_NAME").ToString, item.ID)
                End If
            End If
        Next

    End Sub

    Private Shared Sub InsertIntoItemsTable(ByVal ds As ISHDataSource, ByVal base As ISHGBase, ByVal dwgName As String, ByVal elementId As Guid)

        ' The target table is chosen by exact runtime type using GetType equality, not TypeOf, so
        ' a type derived from one of these classes matches neither branch.
        Dim tableName As String = ""
        If base.GetType = GetType(ISHGGroupInstance) OrElse base.GetType() = GetType(ISHGIcon) OrElse base.GetType() = GetType(ISHGScriptIcon) Then
            tableName = "RKV.T_ITEMS_POINT"
        ElseIf base.GetType() = GetType(ISHGPolyLine) Then
            tableName = "RKV.T_ITEMS_AREA"
        End If

        ' ATTRIBUTES holds one "key:value" line per theme field, each ending with a line feed;
        ' fields Room=101 and Floor=2 give "Room:101", LF, "Floor:2", LF.
        Dim strAttr As String = ""
        Dim node As ISHGraphNode = base.AttachedObjects
        For Each key As String In node.ThemeFieldValColl.AllKeys

            strAttr &= key & ":" & node.ThemeFieldValColl(key) & vbLf
        Next

        Dim insertMan As BLL.InsertUpateManager = New BLL.InsertUpateManager(ds, tableName)

        insertMan.AddDataParameter("GEWERK_ID", base.GewerkID)
        insertMan.AddDataParameter("CONFIG_ID", base.ConfigId)
        insertMan.AddDataParameter("RKV_ID", base.RKVId)
        insertMan.AddDataParameter("DWG_NAME", dwgName)
        insertMan.AddDataParameter("HANDLE", base.AcadHandle)
        insertMan.AddDataParameter("LAYERNAME", base.LayerName)
        ' Date and time are stored as text in "yyyyMMdd" and "HHmm" form, so 14:05 is written as
        ' "1405".
        insertMan.AddDataParameter("UPDATE_DATE", Now.ToString("yyyyMMdd"))
        insertMan.AddDataParameter("UPDATE_TIME", Now.ToString("HHmm"))
        insertMan.AddDataParameter("UPDATE_USER", ISH.PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.User.ToUpper)
        ' The area bounds collapse to the object's position in both tables: X1 and X2 both take X,
        ' and Y1 and Y2 both take Y.
        insertMan.AddDataParameter("AREA_X1", base.X)
        insertMan.AddDataParameter("AREA_X2", base.X)
        insertMan.AddDataParameter("AREA_Y1", base.Y)
        insertMan.AddDataParameter("AREA_Y2", base.Y)
        insertMan.AddDataParameter("ATTRIBUTES", strAttr)
        If tableName = "RKV.T_ITEMS_POINT" Then
            insertMan.AddDataParameter("BL_NAME", base.BlockName)
            insertMan.AddDataParameter("BL_LAYER", base.AcadLayer)
            insertMan.AddDataParameter("X", base.X)
            insertMan.AddDataParameter("Y", base.Y)
            insertMan.AddDataParameter("Z", base.Z)
            ' Scale stays 0 for types with no handled scale; a group instance supplies separate X
            ' and Y factors, an icon supplies one factor used for both, and SCALE_Z is always 0.
            Dim scaleX As Double = 0
            Dim scaleY As Double = 0
            If TypeOf base Is ISHGGroupInstance Then
                scaleX = CType(base, ISHGGroupInstance).ScaleX
                scaleY = CType(base, ISHGGroupInstance).ScaleY

            ElseIf TypeOf base Is ISHGIcon Then
                scaleX = CType(base, ISHGIcon).Scale
                scaleY = CType(base, ISHGIcon).Scale
            End If
            insertMan.AddDataParameter("SCALE_X", scaleX)
            insertMan.AddDataParameter("SCALE_Y", scaleY)
            insertMan.AddDataParameter("SCALE_Z", 0)
            insertMan.AddDataParameter("ROTATE", base.Rotation)
        ElseIf tableName = "RKV.T_ITEMS_AREA" Then
            ' The CType cannot fail here, because the area table is chosen only when base is
            ' exactly an ISHGPolyLine.
            insertMan.AddDataParameter("AREA", CType(base, ISHGPolyLine).Area)
        End If

        ' METADATA tags the row with the markup element ID, and DeleteFromItemsTable finds rows by
        ' this exact string, so both methods must build it the same way.
        insertMan.AddDataParameter("METADATA", "MARKUP_ELEMENTID:" & elementId.ToString())
        insertMan.PerformInsert()

    End Sub
    Private Shared Sub DeleteFromItemsTable(ByVal ds As ISHDataSource, ByVal base As ISHGBase, ByVal dwgName As String, ByVal elementId As Guid)

        ' Never removes a row; it sets END_DATE to today's "yyyyMMdd" on the rows tagged with the
        ' element ID, choosing the table with the same type test as InsertIntoItemsTable so the
        ' row is looked for where it was written.
        Dim tableName As String = ""
        If base.GetType = GetType(ISHGGroupInstance) OrElse base.GetType() = GetType(ISHGIcon) OrElse base.GetType() = GetType(ISHGScriptIcon) Then
            tableName = "RKV.T_ITEMS_POINT"
        ElseIf base.GetType() = GetType(ISHGPolyLine) Then
            tableName = "RKV.T_ITEMS_AREA"
        End If

        Dim updateMan As BLL.InsertUpateManager = New BLL.InsertUpateManager(ds, tableName)
        updateMan.AddDataParameter("END_DATE", Now.ToString("yyyyMMdd"))
        updateMan.AddWhereParameter("METADATA", "MARKUP_ELEMENTID:" & elementId.ToString())
        ' The END_DATE condition uses the separate name END_DATE_WHERE so it does not collide with
        ' the END_DATE value being set, and it compares against DBNull.Value rather than a date.
        updateMan.AddWhereParameter("END_DATE", "END_DATE_WHERE", DBNull.Value)
        updateMan.PerformUpdate()

    End Sub

    '------------------------------------------------------
    'RKV Config ID into Other config id mapping
    '------------------------------------------------------
    Public Shared Function SelectRKVConfigIDVars(ByVal ds As ISHDataSource, ByVal gewerkId As Integer, ByVal configId As Integer) As DataTable
        ' Both ids are Integers, so the concatenated SQL holds only numbers; the query returns
        ' every row for this CONFIG_ID and GEWERK_ID pair.
        Dim strSql As String = "select * from rkv.T_CONFIG_UEBERNAHME_DEFINITION where CONFIG_ID = " & configId & " and GEWERK_ID = " & gewerkId
        Return ds.RunQuery(strSql)
    End Function


    Public Shared Sub InsertDebugData(ByVal ds As ISHDataSource, ByVal LAYER_UID As Guid,
                                                 ByVal ELEMENT_NAME As String,
                                                 ByVal HANDLE As String,
                                                 ByVal BLOCKNAME As String,
                                                 ByVal RKVID As String,
                                                 ByVal PROPERTY_NAME As String,
                                                 ByVal OLD_VALUE As String,
                                                 ByVal NEW_VALUE As String,
                                                 ByVal OLD_ROTATION As Double,
                                                 ByVal NEW_ROTATION As Double,
                                                 ByVal IsDeleted As Boolean,
                                                 ByVal OLD_Pos As ISHPoint,
                                                 ByVal New_Pos As ISHPoint,
                                                 ByVal DEBUG_DATE As DateTime)

        ' Writes one row per call; a Nothing position is stored as 0, 0, 0, so in this table a
        ' missing point reads the same as the origin.
        Dim insertMan As BLL.InsertUpateManager = New BLL.InsertUpateManager(ds, "RKV.T_MARKUP_LAYER_DEBUG")

        insertMan.AddDataParameter("LAYER_UID", LAYER_UID)
        insertMan.AddDataParameter("DEBUG_DATE", DEBUG_DATE)
        insertMan.AddDataParameter("ELEMENT_NAME", ELEMENT_NAME)
        insertMan.AddDataParameter("HANDLE", HANDLE)
        insertMan.AddDataParameter("BLOCKNAME", BLOCKNAME)
        insertMan.AddDataParameter("RKVID", RKVID)
        insertMan.AddDataParameter("PROPERTY_NAME", PROPERTY_NAME)
        insertMan.AddDataParameter("OLD_VALUE", OLD_VALUE)
        insertMan.AddDataParameter("NEW_VALUE", NEW_VALUE)
        insertMan.AddDataParameter("OLD_ROTATION", OLD_ROTATION)
        insertMan.AddDataParameter("NEW_ROTATION", NEW_ROTATION)
        insertMan.AddDataParameter("IsDeleted", IsDeleted)
        insertMan.AddDataParameter("OLD_X", If(OLD_Pos IsNot Nothing, OLD_Pos.X, 0))
        insertMan.AddDataParameter("OLD_Y", If(OLD_Pos IsNot Nothing, OLD_Pos.Y, 0))
        insertMan.AddDataParameter("OLD_Z", If(OLD_Pos IsNot Nothing, OLD_Pos.Z, 0))
        insertMan.AddDataParameter("NEW_X", If(New_Pos IsNot Nothing, New_Pos.X, 0))
        insertMan.AddDataParameter("NEW_Y", If(New_Pos IsNot Nothing, New_Pos.Y, 0))
        insertMan.AddDataParameter("NEW_Z", If(New_Pos IsNot Nothing, New_Pos.Z, 0))
        insertMan.PerformInsert()

    End Sub


#Region "Cables"
    Public Shared Function SelectDwgNameFromItemsArea(ByVal ds As ISHDataSource, ByVal rkvid As String, ByVal gewerkId As Integer) As String
        ' Looks up the DWG of the area item with this RKV_ID whose END_DATE is NULL, meaning a row
        ' that DeleteFromItemsTable has not end-dated; the GEWERK_ID is an Integer concatenated as
        ' digits.
        Return ds.GetValue("SELECT DWG_NAME FROM T_ITEMS_AREA WHERE RKV_ID=@rkvid AND END_DATE IS NULL AND GEWERK_ID=" & gewerkId,
                           ds.GetNewParameter("@rkvid", rkvid & ""))
    End Function
#End Region

    Public Shared Sub InsertUpdateView(ByVal ds As ISHDataSource, ByVal UserName As String, ByVal ProcessName As String, ByVal ColumnName As String, ByVal Key As String, ByVal Value As String)

        ' Upserts one list view setting keyed by UserName, ProcessName, Spaltenname and Key. An
        ' existing row gets only Value updated, otherwise all five columns are inserted; the
        ' existence check and the write are separate statements.
        Dim insertMan As BLL.InsertUpateManager = New BLL.InsertUpateManager(ds, "RKV.Markup_Listenansicht")

        Dim dt As DataTable = ds.RunQuery("SELECT * FROM RKV.Markup_Listenansicht WHERE [UserName] = @username and [ProcessName] = @processname and [Spaltenname] = @columnname and [Key] = @key",
                                          ds.GetNewParameter("@username", UserName & ""),
                                          ds.GetNewParameter("@processname", ProcessName & ""),
                                          ds.GetNewParameter("@columnname", ColumnName & ""),
                                          ds.GetNewParameter("@key", Key & ""))

        If dt.Rows.Count > 0 Then

            insertMan.AddDataParameter("Value", Value)

            insertMan.AddWhereParameter("ProcessName", ProcessName)
            insertMan.AddWhereParameter("UserName", UserName)
            insertMan.AddWhereParameter("Spaltenname", ColumnName)
            insertMan.AddWhereParameter("Key", Key)

            insertMan.PerformUpdate()

        Else

            insertMan.AddDataParameter("ProcessName", ProcessName)
            insertMan.AddDataParameter("UserName", UserName)
            insertMan.AddDataParameter("Spaltenname", ColumnName)
            insertMan.AddDataParameter("Key", Key)
            insertMan.AddDataParameter("Value", Value)

            insertMan.PerformInsert()

        End If


    End Sub

    Public Shared Function SelectView(ByVal ds As ISHDataSource, ByVal UserName As String, ByVal ProcessName As String) As DataTable
        Dim selectedview As DataTable

        ' Returns only the rows whose Key is 'Width', that is, the widths stored for this user and
        ' process.
        selectedview = ds.RunQuery("SELECT * FROM RKV.Markup_Listenansicht WHERE [UserName] = @username and [ProcessName] = @processname and [Key] = 'Width'",
                                   ds.GetNewParameter("@username", UserName & ""),
                                   ds.GetNewParameter("@processname", ProcessName & ""))


        Return selectedview
    End Function
    ''' <summary>
    ''' Removes from dtCams each camera row whose MarkupID names no remaining new item of the
    ''' project's fixed camera markups. A header qualifies when its DESCRIPTION is one of the two
    ''' camera texts, its STATE is 'FIXED' and one of its layers shares a DWF_NAME with a webplan
    ''' row of the project whose END_DATE is NULL. Rows with an empty MarkupID are kept.
    ''' </summary>
    Public Shared Sub CleanCamPoints(ByVal ds As ISHDataSource, ByVal webPlanProjectId As Integer, ByRef dtCams As DataTable)
        Dim sql As String
        sql = "select distinct h.[UID] from fmsProjectWebPlan p
								inner join rkv.T_MARKUP_LAYER l on p.DWF_NAME = l.DWF_NAME
								inner join rkv.T_MARKUP_HEADER h on l.HEADER_UID = h.[UID] and (h.[DESCRIPTION] = @cam360 or h.[DESCRIPTION] = @cam2D)
								where p.PROJECT_ID = @projectId and p.END_DATE is null  and h.[STATE] = 'FIXED'"

        Dim dtLayers As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@projectId", webPlanProjectId), ds.GetNewParameter("@cam360", "Baudokumentation_Kameras360"), ds.GetNewParameter("@cam2D", "Baudokumentation_Kameras"))
        ' A Nothing table or row collection makes the comparison Nothing, which If treats as
        ' False, so dtCams is left unchanged when no header qualifies.
        If dtLayers?.Rows?.Count > 0 Then
            'we have some markup camera layers for webplan
            Dim dictChanges As New Dictionary(Of String, MarkupChange)
            ' Both dictionaries span all headers, so a deletion recorded for one header also hides
            ' a same-named new item in every later header; dictItems is keyed by item ID so it can
            ' be compared with MarkupID.
            Dim dictItems As New Dictionary(Of String, MarkupNewItem)
            Dim uid As Guid
            For Each dr As DataRow In dtLayers.Rows
                uid = dr("UID")
                Dim dtLayer As DataTable = SelectLayer(ds, uid)

                If dtLayer?.Rows.Count > 0 Then
                    'make list of changed and new items
                    For Each layerDr As DataRow In dtLayer.Rows
                        'idea is ... lets see if we have any changes before we find new iten in layer. 
                        'EX: if we have change-deleted and same camera is also new, we dont need that item
                        If layerDr("IS_CHANGE") = True Then
                            Dim obj As Object = DeSerializeChangeData(layerDr("DATA"))
                            If obj IsNot Nothing AndAlso TypeOf obj Is MarkupChange Then
                                Dim change As MarkupChange = obj
                                If change.IsDeleted Then
                                    If Not dictChanges.ContainsKey(change.GraphObject.Name) Then
                                        dictChanges.Add(change.GraphObject.Name, change)
                                    End If
                                End If
                            End If
                        End If
                    Next

                    For Each layerDr As DataRow In dtLayer.Rows
                        If layerDr("IS_NEW") = True Then
                            Dim obj As Object = DeSerializeChangeData(layerDr("DATA"))
                            If obj IsNot Nothing AndAlso TypeOf obj Is MarkupNewItem Then
                                Dim item As MarkupNewItem = obj
                                If Not dictChanges.ContainsKey(item.GraphObject.Name) Then
                                    ' Keys are item.ID strings, the same value
                                    ' InsertIntoItemsTable writes after "MARKUP_ELEMENTID:" and
                                    ' the value compared with MarkupID below.
                                    dictItems.Add(item.ID.ToString(), item)
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            'Now we have list of items for all linked markups. List of working cam create in desktop. Missing items are deleted items. lets delete them from table
            For Each rowCam As DataRow In dtCams.Rows
                If rowCam("MarkupID").ToString() <> String.Empty Then
                    If Not dictItems.ContainsKey(rowCam("MarkupID").ToString()) Then
                        ' Delete marks the row, and AcceptChanges below then drops the marked rows
                        ' from the table the caller passed ByRef, so the caller sees the reduced
                        ' set.
                        rowCam.Delete
                    End If
                End If
            Next
            dtCams.AcceptChanges()
        End If
    End Sub

End Class
