' Wraps one DataRowView and exposes its columns as read-only properties, together with a lazily
' loaded view of related position rows. The first PruefPos access with a non-empty GUID loads the
' positions for that GUID. If a test record exists for the same GUID, its measured values and
' flags are copied into the positions by position kind, and then the changes are accepted. The
' data source given to the constructor is used only for these two loads.
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Public Class MGDElement

    ''' <summary>
    ''' This is only needed by the two queries in PruefPos.
    ''' </summary>
    Private m_ds As ISH.XMLStructure.ISHDataSource
    Private m_row As DataRowView
    ''' <summary>
    ''' Cache for PruefPos. It is Nothing until the first successful load and is then returned as
    ''' is, so later changes to the row's GUID do not reload it.
    ''' </summary>
    Private m_PrefPos As DataView

    Public ReadOnly Property tuv_id As String
        Get
            ' ToString turns a DBNull column into an empty string, and the other string properties
            ' that use it behave the same way.
            Return m_row("tuv_id").ToString
        End Get
    End Property

    Public ReadOnly Property NAME As String
        Get
            ' CStr is used here instead of ToString, so this property requires NAME to hold a
            ' non-null value.
            Return CStr(m_row("NAME"))
        End Get
    End Property

    Public ReadOnly Property hersteller As String
        Get
            Return m_row("hersteller").ToString
        End Get
    End Property

    Public ReadOnly Property type As String
        Get
            Return m_row("type").ToString
        End Get
    End Property

    Public ReadOnly Property fab_nr As String
        Get
            ' The column read is fabr_nr, which differs from the property name, so a rename of
            ' either must keep that mapping.
            Return m_row("fabr_nr").ToString
        End Get
    End Property

    Public ReadOnly Property inv_nr As String
        Get
            Return m_row("inv_nr").ToString
        End Get
    End Property

    Public ReadOnly Property fkenn_138 As String
        Get
            Return m_row("fkenn_138").ToString
        End Get
    End Property

    Public ReadOnly Property fkenn_139 As String
        Get
            Return m_row("fkenn_139").ToString
        End Get
    End Property

    Public ReadOnly Property fkenn_209 As String
        Get
            Return m_row("fkenn_209").ToString
        End Get
    End Property

    Public ReadOnly Property fkenn_147 As String
        Get
            Return m_row("fkenn_147").ToString
        End Get
    End Property

    Public ReadOnly Property DefectPatched As Boolean
        Get
            ' A DBNull value counts as False, and any other value goes through CBool.
            Return Not IsDBNull(m_row("patched")) AndAlso CBool(m_row("patched"))
        End Get
    End Property

    Public ReadOnly Property anzahlPruefPos As String
        Get
            Return m_row("anzahlPruefPos").ToString
        End Get
    End Property

    Public ReadOnly Property PruefPos As DataView
        Get
            ' A DBNull GUID also gives an empty string here, so no load happens and Nothing is
            ' returned. With a GUID present, the load happens once.
            If m_PrefPos Is Nothing AndAlso m_row("GUID").ToString <> String.Empty Then
                m_PrefPos = DBLayerMGD.SelectMGDListPos(m_ds, m_row("GUID")).DefaultView
                If Not IsDBNull(m_row("GUID")) Then
                    ' Only the first test row for the GUID is used. ElementAtOrDefault yields
                    ' Nothing when there is none, and the positions then keep their loaded values.
                    Dim t As System.Data.DataRow = DBLayerMGD.SelectPruefungByKopfGUID(m_ds, m_row("GUID")).AsEnumerable().ElementAtOrDefault(0)
                    If t IsNot Nothing Then
                        For Each drv As DataRowView In m_PrefPos
                            ' Die Sichtpüfung besonders behandeln
                            Select Case drv("FKENN_11").ToString()
                                ' This kind has no measured value, so only FKENN_434 is set, from
                                ' SICHTPRUEFUNG.
                                Case "Sichtprüfung"
                                    If CBool(t.Item("SICHTPRUEFUNG")) = True Then
                                        drv.Item("FKENN_434") = "JA"
                                    Else
                                        drv.Item("FKENN_434") = "NEIN"
                                    End If
                                ' The measured kinds copy the value into FKENN_435 and map the
                                ' matching _PRUEF flag to FKENN_434. For example,
                                ' ABLEIT_GERAET_PRUEF True gives "JA", and False gives "NEIN".
                                Case "Geräteableitstrom"
                                    drv.Item("FKENN_435") = t.Item("ABLEIT_GERAET")
                                    If CBool(t.Item("ABLEIT_GERAET_PRUEF")) = True Then
                                        drv.Item("FKENN_434") = "JA"
                                    Else
                                        drv.Item("FKENN_434") = "NEIN"
                                    End If
                                Case "Patientenableitstrom"
                                    drv.Item("FKENN_435") = t.Item("ABLEIT_PATIENT")
                                    If CBool(t.Item("ABLEIT_PATIENT_PRUEF")) = True Then
                                        drv.Item("FKENN_434") = "JA"
                                    Else
                                        drv.Item("FKENN_434") = "NEIN"
                                    End If
                                Case "Isolationswiderstand"
                                    drv.Item("FKENN_435") = t.Item("ISOLATIONSWIDERSTAND")
                                    If CBool(t.Item("ISOLATIONSWIDERSTAND_PRUEF")) = True Then
                                        drv.Item("FKENN_434") = "JA"
                                    Else
                                        drv.Item("FKENN_434") = "NEIN"
                                    End If
                                Case "Schutzleiterwiderstand"
                                    drv.Item("FKENN_435") = t.Item("SCHUTZLEITERWIDERSTAND")
                                    If CBool(t.Item("SCHUTZLEITERWIDERSTAND_PRUEF")) = True Then
                                        drv.Item("FKENN_434") = "JA"
                                    Else
                                        drv.Item("FKENN_434") = "NEIN"
                                    End If
                            End Select
                        Next drv
                    End If
                End If
                ' Accepting changes turns the copied values into original values, so the table
                ' shows no pending edits. This runs even when no test row was found.
                m_PrefPos.Table.AcceptChanges()
            End If
            Return m_PrefPos
        End Get
    End Property

    Public ReadOnly Property Kopf_Guid As String
        Get
            Return m_row("guid").ToString
        End Get
    End Property

    Public ReadOnly Property Pidx_Hid As String
        Get
            Return m_row("pidx_hid")
        End Get
    End Property

    Public ReadOnly Property Pidx_Uid As String
        Get
            Return m_row("pidx_uid").ToString
        End Get
    End Property

    Public ReadOnly Property Pidx_TypeId As Guid
        Get
            ' The value is unboxed as a Guid, so TYPE_UID must hold a Guid.
            Return Me.Row("TYPE_UID")
        End Get
    End Property

    Public ReadOnly Property Row As DataRowView
        Get
            Return m_row
        End Get
    End Property

    ''' <summary>
    ''' Nothing is queried here. The work is deferred until PruefPos is first read.
    ''' </summary>
    Public Sub New(ds As ISH.XMLStructure.ISHDataSource, row As DataRowView)
        Me.m_ds = ds
        Me.m_row = row
    End Sub

End Class
