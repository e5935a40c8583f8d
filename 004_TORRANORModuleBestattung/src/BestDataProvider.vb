' Collects the persons assigned to location and holder elements of a plan document and publishes
' them as one property set per element. PublishAll and PublishTrees choose the elements and hand
' them to PublishAllInternal. PublishAllInternal queries assignments and persons, builds one
' DataTable row per element and passes the rows to the list overload of PublishData. That overload
' assembles the properties and sends them through the plug-in manager. A full publish first
' resends every previously published id with Nothing, while PublishTrees adds to the earlier set.
' PublishTrees, PublishAllInternal and PublishAll log exceptions instead of throwing them.
Imports ISH
Imports ISH.XMLStructure.XMLDocument
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure
Imports ISH.Search
Imports ISH.Search.XMLDocument
Imports TORRANOR.Framework.Core
Imports TORRANOR.Framework.Core.ModuleLayers.Best
Imports ISH.BLL

	
''' <summary>
''' Gathers burial assignments for plan elements and publishes them to
''' "GarlaRen.DRARALIODataCollector" under the "Best" key, one property set per RKV id, with
''' names prefixed "BEST_".
''' </summary>
Public Class BestDataProvider
	Implements IElementsDataProvider

	''' <summary>
	''' Receives every PublishInformation call; only the two-argument constructor sets it.
	''' </summary>
	Dim m_PManager As PlugInLib.PlugInManager
	''' <summary>
	''' Data source handed to every DBlayerBest query.
	''' </summary>
	Dim m_ds As ISH.XMLStructure.ISHDataSource
	Const Prefix As String = "BEST_"

	''' <summary>
	''' Leaves both fields Nothing, so publishing needs an instance built with the two-argument
	''' constructor.
	''' </summary>
	Public Sub New()

	End Sub

	Public Sub New(PManager As PlugInLib.PlugInManager, ds As ISHDataSource)
		m_PManager = PManager
		m_ds = ds
	End Sub

	Public ReadOnly Property Name As String Implements XMLStructure.IElementsDataProvider.Name
		Get
			Return "BestattungData"
		End Get
	End Property

	Public ReadOnly Property ProvidedName As String Implements XMLStructure.IElementsDataProvider.ProvidedName
		Get
			Return "Bestattung"
		End Get
	End Property

	Public ReadOnly Property ProvidedName2 As String Implements XMLStructure.IElementsDataProvider.ProvidedName2
		Get
			Return String.Empty
		End Get
	End Property

	Public ReadOnly Property ProvidedName3 As String Implements XMLStructure.IElementsDataProvider.ProvidedName3
		Get
			Return String.Empty
		End Get
	End Property

   ''' <summary>
   ''' Picks only location elements whose first 18 RKVId characters are in TreeIds, each RKVId once.
   ''' It passes ClearPrevData False, so earlier ids are not resent with Nothing and the new rows
   ''' are merged into the remembered set.
   ''' </summary>
   Friend Sub PublishTrees(TreeIds As List(Of String), Doc As XMLDocument.XMLDoc)
     Try
       If Not Doc Is Nothing AndAlso Not Doc.GraphDoc Is Nothing Then
         Dim doneTrees As New HashSet(Of String)
         Dim Locations As New List(Of ISHGBase)
         For Each elem As ISHGBase In Doc.GraphDoc.GraphObjects
           If elem.GewerkID = GewerkIDs.Gewerk_Location AndAlso
              TreeIds.Contains(Left(elem.RKVId, 18)) AndAlso
              Not doneTrees.Contains(elem.RKVId) Then
             doneTrees.Add(elem.RKVId)
             Locations.Add(elem)
           End If
         Next

         PublishAllInternal(Locations, False)
       End If
     Catch ex As Exception
       LogHandler.LogError(GetType(BestDataProvider), ex.ToString, ex)
     End Try
   End Sub

   Friend Sub PublishAllInternal(Graves As List(Of ISHGBase), Optional ClearPrevData As Boolean = True)
		' A static local keeps the rows published since the last full publish between calls. A
		' call with ClearPrevData False adds its rows to them.
		Static prevData As DataTable = Nothing
     Try

       'Clear previously fetched data...
       If ClearPrevData AndAlso Not prevData Is Nothing Then
         For Each row As DataRow In prevData.Rows
           ' Sends Nothing as the property set for each previously published id before the new
           ' rows go out; with an empty Graves list this still happens, but the remembered rows
           ' stay as they were.
           m_PManager.PublishInformation("GarlaRen.DRARALIODataCollector", "Best", row("RKV_ID"), Nothing)
         Next
       End If


			
       Dim dt As New DataTable()
       dt.Columns.Add("RKV_ID")
       dt.Columns.Add("Kunde")
       dt.Columns.Add("Interessent")
       dt.Columns.Add("Bestatteter")
       dt.Columns.Add("Qualitaet")
       dt.Columns.Add("Baumart")
       dt.Columns.Add("ISHGBase", GetType(ISHGBase))
       dt.Columns.Add("Restlaufzeit", GetType(TimeSpan))

       ' Rows without a dated assignment keep the largest possible TimeSpan, so they compare
       ' greater than any real remaining time.
       dt.Columns.Item("Restlaufzeit").DefaultValue = New TimeSpan(Long.MaxValue)  'wenn unbegrenzte Restlaufzeit weil unbelegt, dann Ganz viel!
       ' Empty defaults let the &= concatenations below start from an empty string rather than
       ' DBNull.
       dt.Columns.Item("Kunde").DefaultValue = ""
       dt.Columns.Item("Interessent").DefaultValue = ""
       dt.Columns.Item("Bestatteter").DefaultValue = ""
       dt.Columns.Item("Qualitaet").DefaultValue = ""
       dt.Columns.Item("Baumart").DefaultValue = ""


       If Graves.Count > 0 Then
         ' Joins the ids into a quoted, comma-separated list: ids A and B become 'A','B'.
         Dim Grabtable = DBlayerBest.SelectPersonForGrab(m_ds, "'" & Join(Graves.Select(Function(Grave) Grave.RKVId).ToArray(), "','") & "'", Nothing)

         ' Groups assignment rows by ID2 so each element finds its rows without scanning the
         ' table; rows with an empty ID2 are dropped.
         Dim GrabtableLookupDictionary As New Dictionary(Of String, List(Of DataRow))
         For Each grabRow As DataRow In Grabtable.Rows
           Dim GrabRkv As String = grabRow("ID2").ToString
           If GrabRkv <> String.Empty Then
             If Not GrabtableLookupDictionary.ContainsKey(GrabRkv) Then GrabtableLookupDictionary.Add(GrabRkv, New List(Of DataRow))
             GrabtableLookupDictionary(GrabRkv).Add(grabRow)
           End If
         Next

         Dim personProperties = DBlayerBest.SelectAllPersonsForPropertyPublish(m_ds)
         ' Keys every person row by PNR; a duplicate PNR makes ToDictionary throw, which the Catch
         ' below logs, so nothing new is published in that run.
         Dim PersonTable = (From row As Object In personProperties.Rows
                            Select DirectCast(row, DataRow)).ToDictionary(Function(row) CStr(row("PNR")), Function(row) row)


         For Each grabobject As ISHGBase In Graves

           ' Single quotes at either end are removed for the RKV_ID column, while the lookup below
           ' keeps using RKVId unchanged.
           Dim Rkvid = grabobject.RKVId.Trim(Chr(39))

           ' 2. Sammle Attribute zu  Grabstelle.
           Dim row As DataRow = dt.NewRow
           row("ISHGBase") = grabobject
           row("RKV_ID") = Rkvid

           If GrabtableLookupDictionary.ContainsKey(grabobject.RKVId) Then
             For Each InRow As DataRow In GrabtableLookupDictionary.Item(grabobject.RKVId)
               Dim strZeitRaum As String = ""

               ' Period text and remaining time come only from assignments with both dates. The
               ' remaining time is DATE_TO minus now, and it is negative once expired. Each such
               ' assignment overwrites it, so the last one wins.
               If Not IsDBNull(InRow("DATE_FROM")) AndAlso
                  Not IsDBNull(InRow("DATE_TO")) Then
                 strZeitRaum = ", " & FMCommon.FromX14Date(InRow("DATE_FROM").ToString).ToString("yyyy.MM.dd") & " - " & FMCommon.FromX14Date(InRow("DATE_TO").ToString).ToString("yyyy.MM.dd")
                 Dim Restlaufzeit As TimeSpan = FMCommon.FromX14Date(InRow("DATE_TO")) - Now
                 row("Restlaufzeit") = Restlaufzeit
               End If

               ' Only the last seven characters of ID1 are matched against PNR keys; assignments
               ' with no matching person add nothing.
               Dim PersonRowid As String = Right(InRow("ID1"), 7)
               If PersonTable.ContainsKey(PersonRowid) Then
                 Dim personRow As DataRow = PersonTable.Item(PersonRowid)


                 ' The last two characters of XID choose the column; other endings are ignored.
                 ' Each match appends "FNAM VNAM, yyyy.MM.dd - yyyy.MM.dd; ", without the period
                 ' part when a date is missing.
                 Select Case Right(InRow("XID").ToString, 2)
                   Case "40"
                     row("Kunde") &= personRow("FNAM") & " " & personRow("VNAM") & strZeitRaum & "; "
                   Case "50"
                     row("Interessent") &= personRow("FNAM") & " " & personRow("VNAM") & strZeitRaum & "; "
                   Case "60"
                     row("Bestatteter") &= personRow("FNAM") & " " & personRow("VNAM") & strZeitRaum & "; "
                 End Select

               End If
             Next


           End If
           row("Kunde") = row("Kunde").ToString.TrimEnd(vbCrLf)
           row("Interessent") = row("Interessent").ToString.TrimEnd(vbCrLf)
           row("Bestatteter") = row("Bestatteter").ToString.TrimEnd(vbCrLf)

           ' Tree data is fetched only when the third dash-separated segment parses to 2, as "002"
           ' does, using the first 18 characters of the id.
           Dim split = Rkvid.Split(CChar("-"))
           Dim typ As Integer = 0
           If split.Length > 2 AndAlso
              Integer.TryParse(Rkvid.Split(CChar("-"))(2), typ) AndAlso
              typ = 2 Then
             row("Qualitaet") = DBlayerBest.SelectBaumQualitaet(m_ds, Rkvid.Substring(0, 18))
             row("Baumart") = DBlayerBest.SelectBaumart(m_ds, Rkvid.Substring(0, 18))
           End If


           dt.Rows.Add(row)

         Next

         ' A full publish replaces the remembered rows, while a partial one merges into them, so
         ' the next full publish also resends these ids with Nothing.
         If ClearPrevData OrElse prevData Is Nothing Then prevData = dt Else prevData.Merge(dt)
         ' Select() with no filter returns every row as an array, which the IList overload of
         ' PublishData accepts.
         PublishData(dt.Select())
       End If
     Catch ex As Exception
       LogHandler.LogError(GetType(BestDataProvider), ex.ToString, ex)
     End Try
		
   End Sub

   ''' <summary>
   ''' Collects location and holder elements, each RKVId once, and runs a full publish that first
   ''' clears the remembered ids. It returns 0 whether or not anything was published.
   ''' </summary>
   Public Function PublishAll(Doc As XMLDocument.XMLDoc) As Integer Implements XMLStructure.IElementsDataProvider.PublishAll

     Try
       If Not Doc Is Nothing AndAlso Not Doc.GraphDoc Is Nothing Then
         Dim doneGraves As New HashSet(Of String)
         Dim Grabs As New List(Of ISHGBase)
         For Each elem As ISHGBase In Doc.GraphDoc.GraphObjects
           If elem.GewerkID = GewerkIDs.Gewerk_Location OrElse elem.GewerkID = GewerkIDs.Gewerk_Holder Then
             ' Wenn ein Grab oder eine Urnenstelle nicht behandelt wurde, dann berücksichtigen.
             If Not doneGraves.Contains(elem.RKVId) Then
               doneGraves.Add(elem.RKVId)
               Grabs.Add(elem)
             End If
           End If
         Next

         PublishAllInternal(Grabs)
       End If
     Catch ex As Exception
       LogHandler.LogError(GetType(BestDataProvider), ex.ToString, ex)
     End Try

     Return 0
   End Function

   ''' <summary>
   ''' Does no work for a whole document and returns 0.
   ''' </summary>
   Public Function PublishData(Doc As XMLDocument.XMLDoc) As Integer Implements XMLStructure.IElementsDataProvider.PublishData
     Return 0
   End Function

   ''' <summary>
   ''' Expects DataRows shaped like the table from PublishAllInternal. Nothing is caught here, so a
   ''' failing CInt stops the loop. When PublishAllInternal is the caller, the remaining rows go
   ''' unpublished and the error is logged there.
   ''' </summary>
   Public Function PublishData(data As System.Collections.IList) As Integer Implements XMLStructure.IElementsDataProvider.PublishData
     For Each row As DataRow In data
       Dim elem As ISHGBase = row.Item("ISHGBase")

       Dim RKVId As String = row.Item("RKV_ID")

       Dim RkvSplitHelp As String() = row.Item("RKV_ID").ToString.Split(CChar("-"))

       Dim properties As New Dictionary(Of String, PropertyValue)

       Dim prop As PropertyValue

       prop = New PropertyValue(Prefix & "Kunden", row("Kunde"), "Kunden", Me.ProvidedName, "zugewiesene Kunden", GetType(String).FullName)
       ' Gives the value a converter built with the "; " separator used to join the names, but
       ' only when none is set already.
       If prop.Converter Is Nothing Then prop.Converter = New ISH.TypeConverters.ExpandableStringToArrayConverter("; ")
       properties.Add(prop.Name, prop)

       prop = New PropertyValue(Prefix & "Interessenten", row("Interessent"), "Interessenten", Me.ProvidedName, "zugewiesene Interessenten", GetType(String).FullName)
       If prop.Converter Is Nothing Then prop.Converter = New ISH.TypeConverters.ExpandableStringToArrayConverter("; ")
       properties.Add(prop.Name, prop)

       prop = New PropertyValue(Prefix & "Bestatteter", row("Bestatteter"), "Bestatteter", Me.ProvidedName, "zugewiesener Bestatteter", GetType(String).FullName)
       If prop.Converter Is Nothing Then prop.Converter = New ISH.TypeConverters.ExpandableStringToArrayConverter("; ")
       properties.Add(prop.Name, prop)

       ' Eigenschaft Name zusammenbasteln
       If RkvSplitHelp.Length > 2 Then
         ' Segment 2 selects the kind. Kinds 001 and 002 read segment 4 and kind 003 reads up to
         ' segment 3, so ids with fewer segments, or with non-numeric ones, throw. Ids with fewer
         ' than three segments or another kind get only the three person properties.
         If RkvSplitHelp(2) = "001" Then

           prop = New PropertyValue(Prefix & "Bereich", CInt(RkvSplitHelp(1)), "Bereich", Me.ProvidedName, "Bereich", GetType(Integer).FullName)
           properties.Add(prop.Name, prop)
           prop = New PropertyValue(Prefix & "Spalte", CInt(RkvSplitHelp(3)), "Spalte", Me.ProvidedName, "Spalte", GetType(Integer).FullName)
           properties.Add(prop.Name, prop)

           If elem.GewerkID = GewerkIDs.Gewerk_Location Then
             Dim key As Integer = CInt(RkvSplitHelp(4))
             prop = New PropertyValue(Prefix & "Reihe", key, "Reihe", Me.ProvidedName, "Reihe", GetType(Integer).FullName)
             properties.Add(prop.Name, prop)
           ElseIf elem.GewerkID = GewerkIDs.Gewerk_Holder Then
             ' Holder ids carry the row in the first three characters of segment 4. When the
             ' segment is not numeric, its last two characters are a place code: 012AB gives Reihe
             ' 12 and whatever GetPlatzText returns for AB.
             Dim key As Integer = CInt(Left(RkvSplitHelp(4), 3))
             prop = New PropertyValue(Prefix & "Reihe", key, "Reihe", Me.ProvidedName, "Reihe", GetType(Integer).FullName)
             properties.Add(prop.Name, prop)
             Dim Platz As String = ""
             If Not IsNumeric(RkvSplitHelp(4)) Then
               Platz = DBlayerBest.GetPlatzText(Right(RkvSplitHelp(4), 2))
             End If
             ' Platz is published as an empty string when segment 4 is numeric.
             prop = New PropertyValue(Prefix & "Platz", Platz, "Platz", Me.ProvidedName, "Platz", GetType(String).FullName)
             properties.Add(prop.Name, prop)
           End If

         ElseIf RkvSplitHelp(2) = "002" Then

           ' Tree elements publish Platz as an integer, unlike the string Platz of holder
           ' elements.
           prop = New PropertyValue(Prefix & "Baum", CInt(RkvSplitHelp(3)), "Baum", Me.ProvidedName, "Baum", GetType(Integer).FullName)
           properties.Add(prop.Name, prop)

           prop = New PropertyValue(Prefix & "Platz", CInt(RkvSplitHelp(4)), "Platz", Me.ProvidedName, "Platz", GetType(Integer).FullName)
           properties.Add(prop.Name, prop)

           prop = New PropertyValue(Prefix & "Qualität", row("Qualitaet"), "Qualität", Me.ProvidedName, "Qualität", GetType(String).FullName)
           properties.Add(prop.Name, prop)

           prop = New PropertyValue(Prefix & "Baumart", row("Baumart"), "Baumart", Me.ProvidedName, "Baumart", GetType(String).FullName)
           properties.Add(prop.Name, prop)

         ElseIf RkvSplitHelp(2) = "003" Then
           ' Beisetzung

           prop = New PropertyValue(Prefix & "Bereich", CInt(RkvSplitHelp(1)), "Bereich", Me.ProvidedName, "Bereich", GetType(Integer).FullName)
           properties.Add(prop.Name, prop)

           prop = New PropertyValue(Prefix & "Grab", CInt(RkvSplitHelp(3)), "Grab", Me.ProvidedName, "Grab", GetType(Integer).FullName)
           properties.Add(prop.Name, prop)

         End If
       End If

       ' Keyed by RKV_ID without surrounding quotes, the same value a later full publish resends
       ' with Nothing.
       m_PManager.PublishInformation("GarlaRen.DRARALIODataCollector", "Best", RKVId, properties)
     Next

     Return 0
   End Function

   ''' <summary>
   ''' Returns 0 without querying; SupportsQuery reports False.
   ''' </summary>
   Public Function QueryData(Doc As XMLDocument.XMLDoc) As Object Implements XMLStructure.IElementsDataProvider.QueryData
     Return 0
   End Function

   Public ReadOnly Property SupportsPublishDataByData As Boolean Implements XMLStructure.IElementsDataProvider.SupportsPublishDataByData
     Get
       Return False
     End Get
   End Property

   Public ReadOnly Property SupportsPublishDataByDoc As Boolean Implements XMLStructure.IElementsDataProvider.SupportsPublishDataByDoc
     Get
       Return True
     End Get
   End Property

   Public ReadOnly Property SupportsPulishAll As Boolean Implements XMLStructure.IElementsDataProvider.SupportsPulishAll
     Get
       Return True
     End Get
   End Property

   Public ReadOnly Property SupportsQuery As Boolean Implements XMLStructure.IElementsDataProvider.SupportsQuery
     Get
       Return False
     End Get
   End Property
 End Class
