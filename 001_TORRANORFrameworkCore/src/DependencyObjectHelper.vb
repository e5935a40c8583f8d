Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Markup.Primitives
''' <summary>
''' STELLT UTILITY-METHODEN FUER DEN UMGANG MIT DependencyObject UND DEREN
''' DependencyProperty INSTANZEN BEREIT
''' </summary>
Public NotInheritable Class DependencyObjectHelper
    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' GIBT DIE LISTE DER DEPENDENCY PROPERTIES AUFGRUND DER 
    ''' ANGABEN DES XAML-STUFFS ZURUECK
    ''' </summary>
    Public Shared Function GetDependencyProperties(element As Object) As List(Of DependencyProperty)
        Dim depProperties As New List(Of DependencyProperty)
        ' Only properties the markup writer reports for the element are listed, so a property
        ' it does not report is missing from the result.
        Dim markupObj As MarkupObject = MarkupWriter.GetMarkupObjectFor(element)

        If Not markupObj Is Nothing Then
            For Each [property] As MarkupProperty In markupObj.Properties
                If Not [property].DependencyProperty Is Nothing Then
                    depProperties.Add([property].DependencyProperty)
                End If
            Next
        End If

        Return depProperties

    End Function

    ''' <summary>
    ''' GIBT DIE LISTE DER ATTACHED PROPERTIES AUFGRUND DER ANGABEN DES XAML-STUFFS ZURUECK
    ''' </summary>
    Public Shared Function GetAttachedProperties(element As Object) As List(Of DependencyProperty)
        Dim depProperties As New List(Of DependencyProperty)
        ' Only entries flagged as attached are collected; the result is empty when the element
        ' gives no markup object.
        Dim markupObj As MarkupObject = MarkupWriter.GetMarkupObjectFor(element)

        If Not markupObj Is Nothing Then
            For Each [property] As MarkupProperty In markupObj.Properties
                If [property].IsAttached Then
                    depProperties.Add([property].DependencyProperty)
                End If
            Next
        End If

        Return depProperties

    End Function

    ''' <summary>
    ''' DIE IM xaml DEFINIERTE ATTACHED PROPERTY LIEFERN
    ''' </summary>
    Public Shared Function GetAttachedPropertyValue(element As DependencyObject, depProperty As DependencyProperty) As Object
        ' Starts at the element itself and walks upward; the first element that lists the
        ' property wins, so a nearer element overrides a value set higher up. Returns Nothing
        ' when no element on the path lists it.
        Dim parent As DependencyObject = element
        'FRAGE: WESHALB Poperty am OBERSTEN ITEM, FALLS PASSEND NOCH ERMITTELWN? ANTWORT: SO KOENNE EG AUCH EIN ITEM
        'AUF irgendeinem level das attached property umdefinieren.
        Do While Not parent Is Nothing
            Dim markupObj As MarkupObject = MarkupWriter.GetMarkupObjectFor(parent)

            For Each prop As MarkupProperty In markupObj.Properties
                ' Reference comparison: it must be the same registered property instance.
                If prop.DependencyProperty Is depProperty Then
                    Return parent.GetValue(depProperty)
                End If
            Next

            ' The logical parent is preferred; the visual parent is used only when there is no
            ' logical one, so content inside templates still reaches its host.
            Dim nextParent As DependencyObject = LogicalTreeHelper.GetParent(parent)
            If nextParent Is Nothing Then nextParent = VisualTreeHelper.GetParent(parent)
            parent = nextParent
        Loop

        Return Nothing
    End Function

End Class
