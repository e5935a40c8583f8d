Imports System.ComponentModel
Imports ISH.XMLStructure
Imports TORRANOR.Framework.Core

''' <summary>
''' Copies the template structure onto every property in a background worker. All changes are
''' written in one transaction.
''' </summary>
Public Class SyncManager

    ''' <summary> Hintergrundworker für das synchronisieren der Liegenschaften </summary>
    Public WithEvents SyncLiegenschaftenWorker As BackgroundWorker

    ''' <summary> Die ISHDataSource </summary>
    Private ds As ISHDataSource

    ''' <summary> Der Progress für die Liegenschaften </summary>
    Private liegenschaftenProgress As Integer

    ''' <summary> Der prozentuale Progress für die Liegenschaften </summary>
    Private liegenschaftenProgressPercent As Integer

    ''' <summary> Initialisiert den SyncManager </summary>
    ''' <param name="ds">      Die ISHDataSource </param>
    ''' <param name="progressreported">    Ein Delegat zu einer Callback-Funktion, welche ausgeführt wird, wenn ein Synchronisierungsfortschritt gemeldet wird </param>
    ''' <param name="callback"> Ein Delegat zu einer Callback-Funktion, welche ausgeführt wird, sobald die Synchronisierung abgeschlossen wurde </param>
    Public Sub New(ByVal ds As ISHDataSource, ByVal progressreported As Action(Of Object, Object), ByVal callback As Action(Of Object, Object))
        Me.SyncLiegenschaftenWorker = New BackgroundWorker()
        ' ReportProgress throws InvalidOperationException unless this is set.
        Me.SyncLiegenschaftenWorker.WorkerReportsProgress = True

        Me.ds = ds
        ' An exception thrown in DoWork does not surface on the caller's thread. It reaches this
        ' callback in RunWorkerCompletedEventArgs.Error.
        AddHandler Me.SyncLiegenschaftenWorker.RunWorkerCompleted, Sub(s, e) callback(s, e)
        AddHandler Me.SyncLiegenschaftenWorker.ProgressChanged, Sub(s, e) progressreported(s, e)
    End Sub

    ''' <summary> Startet einen Hintergrundworker, welcher oen Synchronisierungsvorgang durchführt </summary>
    Public Sub Start()
        SyncLiegenschaftenWorker.RunWorkerAsync()
    End Sub

    ''' <summary> Führt den eigentlichen Synchronisierungsvorgang durch </summary>
    ''' <param name="sender">   Der Hintergrundworker </param>
    ''' <param name="e">        Der Parameter </param>
    Private Sub SyncLiegenschaftenWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles SyncLiegenschaftenWorker.DoWork
        ' The transaction covers the temp tables and both final inserts, so a run stores either
        ' every property's objects or none.
        liegenschaftenProgress = 0
        ds.BeginTransaction()
        Try
            Dim liegenschaften As DataTable

            ' Because of the left join, a property with several objects appears once per object. A
            ' property without any object gets objid '001'. The progress total counts these rows,
            ' not distinct properties.
            liegenschaften = ds.RunQuery("select lieg.liegid , isnull(obj.objid,'001') objid from t_liegenschaft lieg left join t_objekt obj on obj.liegid = lieg.liegid")


            ' Session temp tables stage the new rows. Their column order must match ish_torranor.pidx
            ' and ish_torranor.ot_wi_common, because the final inserts use select *. HID is the primary
            ' key, so a duplicate HID fails the run.
            Dim createPidxTempTable As String = "CREATE TABLE #Sync_PIDX (
	[UID] [uniqueidentifier] NOT NULL,
	[RKV_ID] [varchar](50) NULL,
	[GEWERK_ID] [smallint] NULL,
	[HID] [varchar](150) primary key NOT NULL,
	[HID_TYPEID] [smallint] NOT NULL,
	[TYPEID] [int] NULL,
	[STATE] [smallint] NULL,
	[CHILDS] [int] NOT NULL,
	[INTEND] [smallint] NOT NULL,
	[NAME] [nvarchar](250) NULL,
	[DESCRIPTION] [nvarchar](300) NULL,
	[COMMENT] [nvarchar](300) NULL,
	[SERIALNR] [nvarchar](100) NULL,
	[SERIALNR2] [nvarchar](100) NULL,
	[AMOUNT] [int] NULL,
	[CHUID] [smallint] NOT NULL,
	[CHDAT] [smalldatetime] NOT NULL,
	[CRUID] [smallint] NOT NULL,
	[CRDAT] [smalldatetime] NOT NULL,
	[SORT_EXPRESSION] [nvarchar](2000) NULL,
	[SORT_TYPE] [smallint] NULL,
	[SORT_VALUE] [nvarchar](20) NULL,
	[PREDECESSOR] [varchar](150) NULL,
	[AUSDAT] [smalldatetime] NULL,
	[TYPE_UID] [uniqueidentifier] NULL,
	[REF_TEMPLATE_UID] [uniqueidentifier] NULL)


CREATE TABLE #Sync_OT_WI_COMMON(
	[UID] [uniqueidentifier] NOT NULL,
	[HID] [varchar](150) primary key  NOT NULL,
	[HID_TYPEID] [int] NULL,
	[GLTKEY] [varchar](300) NULL,
	[GLTBEZ] [nvarchar](300) NULL,
	[INTEND] [int] NULL,
	[ANGEW_NORMEN] [nvarchar](1000) NULL,
	[Barcode] [nvarchar](300) NULL,
	[ELEM_BEZ_KURZ] [nvarchar](300) NULL,
	[Eigentuemer] [nvarchar](max) NULL,
	[Betreiber] [nvarchar](max) NULL,
	[Alarmierung] [nvarchar](max) NULL,
	[Hersteller] [nvarchar](max) NULL,
	[Lieferant] [nvarchar](max) NULL,
	[GeraeteVerantwortlicher_PNR] [nvarchar](max) NULL,
	[GeraeteVerantwortlicher_NAME] [nvarchar](max) NULL,
	[Ansprechpartner_NAME] [nvarchar](max) NULL,
	[Ansprechpartner_PNR] [nvarchar](max) NULL,
	[Betriebsstatus] [nvarchar](max) NULL,
	[Anschaffungsdatum] [nvarchar](max) NULL,
	[Baujahr] [nvarchar](max) NULL,
	[Inbetriebname] [nvarchar](max) NULL,
	[TechLebensende] [nvarchar](max) NULL,
	[Typenbezeichnung] [nvarchar](max) NULL,
	[PRUEFNUMMER] [nvarchar](300) NULL,
	[GEW_BEGINN] [datetime] NULL,
	[GEW_ENDE] [datetime] NULL,
	[Funktionstraeger_PNR] [nvarchar](200) NULL,
	[Funktionstraeger_NAME] [nvarchar](500) NULL,
	[Errichtungsgrundlage] [nvarchar](200) NULL,
	[Gueltig] [nvarchar](max) NULL,
	[Kostenstelle] [nvarchar](max) NULL,
	[Durchfuehrender_PNR] [nvarchar](200) NULL,
	[Durchfuehrender_NAME] [nvarchar](500) NULL,
	[Type] [nvarchar](max) NULL,
	[Heizungsart] [nvarchar](max) NULL,
	[Brennstoff] [nvarchar](max) NULL,
	[Regelung] [nvarchar](max) NULL,
	[Visualisierung] [nvarchar](max) NULL,
	[Eichfaehig] [nvarchar](max) NULL,
	[Nennleistung] [nvarchar](max) NULL,
	[Volumen] [nvarchar](max) NULL)"

            ds.RunQuery(createPidxTempTable)

            Dim liegenschaftenCount = liegenschaften.Rows.Count

            For Each liegenschaft In liegenschaften.Rows
                SyncLiegenschaft(liegenschaftenCount, liegenschaft("liegid"), liegenschaft("objid"))
            Next

            ' Alle zu erzeugenden Objekte aus den temporären Tabellen in die Persistenten übertragen
            ds.RunQueryTimeOut("insert into ish_torranor.pidx select * from #sync_pidx", 10000)
            ds.RunQueryTimeOut("insert into ish_torranor.ot_wi_common select * from #sync_ot_wi_common", 10000)

            ' Commit happens only after both persistent inserts have succeeded.
            ds.CommitTransaction()

        Catch ex As Exception
            ' The rethrown exception ends DoWork and is passed to the completion callback.
            ds.RollbackTransaction()
            Throw ex
        Finally
            ' The drop runs after either commit or rollback, so the same connection can create the
            ' temp tables again on a later run.
            ds.RunQuery("if object_id('tempdb..#sync_pidx') is not null drop table #sync_pidx; if object_id('tempdb..#sync_ot_wi_common') is not null drop table #sync_ot_wi_common")
        End Try

    End Sub

    ''' <summary> Synchronisiert eine bestimmte Liegenschaft </summary>
    ''' <param name="liegenschaftenCount">   Anzahl der Liegenschaften </param>
    ''' <param name="liegenschaft">     Der LiegschaftsHID </param>
    ''' <param name="objekt">           Der ObjektHID </param>
    Private Sub SyncLiegenschaft(ByVal liegenschaftenCount As Integer, ByVal liegenschaft As String, ByVal objekt As String)

        ' Every property is synced from the same fixed template HID.
        DBLayer.SyncLiegenschaftFromTemplate(ds, New HID("01-999999-001"), liegenschaft, objekt)

        liegenschaftenProgress += 1
        ' For example, row 3 of 8 gives 37.5, which CInt rounds to the even value 38. With zero
        ' rows the loop never runs, so there is no division by zero.
        liegenschaftenProgressPercent = CInt(liegenschaftenProgress / liegenschaftenCount * 100)
        ' The anonymous object arrives as UserState. Handlers must read Current and Total by late
        ' binding.
        SyncLiegenschaftenWorker.ReportProgress(liegenschaftenProgressPercent, New With {.Current = liegenschaftenProgress, .Total = liegenschaftenCount})
    End Sub

End Class
