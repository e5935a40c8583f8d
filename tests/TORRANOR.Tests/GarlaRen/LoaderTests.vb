Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports TORRANOR.Framework.Core

Namespace GarlaRen

    ''' <summary>
    ''' The plug-in as the host creates it. Handing it the plug-in manager starts the app spaces, whose container holds WPF
    ''' controls, so under Mono only what the loader does without them is driven here.
    ''' </summary>
    Public Class LoaderTests

        ''' <summary>The loader listens to the spaces' shared events, so the host creates one for the whole run.</summary>
        Private Shared ReadOnly Loader As New Lazy(Of Global.GarlaRen.TORRANORLoader)(
            Function()
                XMLProject.Open(TestData.Open("TORRANOR"))
                Return New Global.GarlaRen.TORRANORLoader()
            End Function)

        <Fact>
        Public Sub StepPastTheLastElementWrapsToTheFirst()
            Assert.NotNull(Loader.Value)
            XMLDoc.CurrentXMLDoc = New XMLDoc("plan.xml")
            Dim doc = XMLDoc.CurrentXMLDoc.GraphDoc
            For Each id In {"B", "C", "A"}
                doc.AddGraphObject(New ISHGBase(doc, id) With {.Name = id, .RKVId = id, .GewerkID = TORRANORGewerk.TGA})
            Next
            doc.AddGraphObject(New ISHGBase(doc, "X") With {.Name = "X", .RKVId = "0", .GewerkID = 99})
            CType(doc.GraphObjects("C"), ISHGBase).SelectMe()

            ApplicationSpace.OnSelectNextPrevGraphicElement(Me, New SelectNextPrevGraphicElementEventArgs(TORRANORGewerk.TGA, "", 1))
            Assert.Equal("A", CType(doc.SelectedObjects.Item(0), ISHGBase).Name)

            ApplicationSpace.OnSelectNextPrevGraphicElement(Me, New SelectNextPrevGraphicElementEventArgs(TORRANORGewerk.TGA, "", -1))
            Assert.Equal("C", CType(doc.SelectedObjects.Item(0), ISHGBase).Name)
        End Sub

    End Class

End Namespace
