' Stand-in for the host's company converters ISH.BLL.FirmaConverter and
' FirmaAnsprechpartnerConverter: show the id of a company of the company register
' (dbo.T_FIRMENVERWALTUNG) or of one of its contacts (dbo.T_FIRMENVERWALTUNG_ANSPRECHPARTNER) as its
' name; an unknown id stays as it is.
Imports ISH.XMLStructure

Namespace ISH.BLL

    Public MustInherit Class RegisterNameConverter
        Implements IValueConverter

        Private ReadOnly m_ds As ISHDataSource
        Private ReadOnly m_Sql As String

        Protected Sub New(ds As ISHDataSource, sql As String)
            m_ds = ds
            m_Sql = sql
        End Sub

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing OrElse IsDBNull(value) OrElse value.ToString() = String.Empty Then Return String.Empty
            Dim name = m_ds.GetValue(m_Sql, m_ds.GetNewParameter("id", value.ToString()))
            Return If(name Is Nothing OrElse IsDBNull(name), value.ToString(), name.ToString())
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    Public Class FirmaConverter
        Inherits RegisterNameConverter

        Public Sub New(ds As ISHDataSource)
            MyBase.New(ds, "SELECT FIRMA FROM dbo.T_FIRMENVERWALTUNG WHERE AUTOID = @id")
        End Sub
    End Class

    Public Class FirmaAnsprechpartnerConverter
        Inherits RegisterNameConverter

        Public Sub New(ds As ISHDataSource)
            MyBase.New(ds, "SELECT ANSPRECHPERSON FROM dbo.T_FIRMENVERWALTUNG_ANSPRECHPARTNER WHERE AUTOID = @id")
        End Sub
    End Class

End Namespace
