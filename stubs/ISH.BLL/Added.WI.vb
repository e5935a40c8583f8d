' Stand-in for the host's business library (ISH.BLL): the company converters that WI's maintenance list (DBLayerWI) and
' its Excel export call, the property list of WI's area versions, and the dictionary extension of their filters.
Imports System.Globalization
Imports System.Windows.Data
Imports ISH.XMLStructure

Namespace ISH.BLL

    ''' <summary>A company number (T_FIRMENVERWALTUNG.AUTOID) shown as the company's name.</summary>
    Public Class FirmaConverter
        Implements IValueConverter

        Protected ReadOnly m_ds As ISHDataSource

        Public Sub New(ds As ISHDataSource)
            m_ds = ds
        End Sub

        Protected Overridable Function Lookup(id As Integer) As DataRow
            Return FMFirmen.SelectFirma(m_ds, id)
        End Function

        Protected Overridable ReadOnly Property NameColumn As String = "FIRMA"

        ''' <summary>The name, or the empty string for no or an unknown number.</summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim id As Integer
            If value Is Nothing OrElse Not Integer.TryParse(value.ToString, id) Then Return String.Empty
            Dim row = Lookup(id)
            Return If(row Is Nothing, String.Empty, row(NameColumn).ToString)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class

    ''' <summary>A contact number (T_FIRMENVERWALTUNG_ANSPRECHPARTNER.AUTOID) shown as the contact's name.</summary>
    Public Class FirmaAnsprechpartnerConverter
        Inherits FirmaConverter

        Public Sub New(ds As ISHDataSource)
            MyBase.New(ds)
        End Sub

        Protected Overrides Function Lookup(id As Integer) As DataRow
            Return FMFirmen.GetAnsprechpartnerByAnsprechpartnerID(m_ds, id)
        End Function

        Protected Overrides ReadOnly Property NameColumn As String = "ANSPRECHPERSON"
    End Class

    Partial Public Class FMLiegenschaftsLayer

        ''' <summary>
        ''' The properties of the register (LIEGID, WIRTSCHAFTSKOERPER) by id; the host narrows them to the user's rights,
        ''' which this stand-in does not keep.
        ''' </summary>
        Public Shared Function SelectLiegList(ds As ISHDataSource, valid As Boolean, security As Secure.Interface.ISecurityProvider) As DataTable
            Return ds.RunQuery("SELECT LIEGID, WIRTSCHAFTSKOERPER FROM T_LIEGENSCHAFT ORDER BY LIEGID")
        End Function

    End Class

    Public Module DictionaryExtensions

        ''' <summary>Adds the entry unless the key is there already; True when it was added.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function TryAdd(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
            If dictionary.ContainsKey(key) Then Return False
            dictionary.Add(key, value)
            Return True
        End Function

    End Module

End Namespace

Namespace ISH.Localization

    ''' <summary>The host's texts by key, as WI's dialogs read them through ISHResourceManager.SR.</summary>
    Public MustInherit Class ResourceManager

        Public Function GetResource(key As String) As String
            Return Text(key)
        End Function

        Protected MustOverride Function Text(key As String) As String

    End Class

End Namespace

Namespace ISH.BLL.Localization

    Partial Public Class ISHResourceManager
        Inherits ISH.Localization.ResourceManager

        Protected Overrides Function Text(key As String) As String
            Return GetResource(key)
        End Function

    End Class

End Namespace
