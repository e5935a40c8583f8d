Imports System.Drawing.Imaging
Imports ISH.XMLStructure
Imports System.Data.Common
Imports System.IO
Imports System.Windows.Media.Imaging

''' <summary>
''' Shared helpers over the IMAGES and IMAGES_ASSIGN tables. Every write goes to the database first
''' and only then updates the cached Images or assigns in the InfrastructureContainer, so a failed
''' statement leaves the cache untouched.
''' </summary>
Public Class DataImages

    Inherits Data

#Region "Konstanten"

    Public Structure ImageKeyTypes
        Public Const ObjectType_Tree As String = "OTYP_TREE"
        Public Const ObjectType_View As String = "OTYP_VIEW"
        Public Const AppSpace_Icon As String = "APPSPACE_ICO"
        Public Const OD_Interface As String = "OD_Interface"
        Private unused As Integer
    End Structure

#End Region

#Region "Methods.Images"

    ''' <summary>
    ''' Laden eines images
    ''' </summary>
    ''' <param name="ds">Datasource des images</param>
    ''' <param name="id">Id des images</param>
    ''' <returns></returns>
    Public Shared Function SelectImage(ds As ISHDataSource, id As Guid) As TORRANORImage

        ' Guid.ToString() yields the 36-character hyphenated form, which is what the ID comparison
        ' matches.
        Dim sql = "SELECT * FROM @schema.IMAGES WHERE ID='" + id.ToString() + "'"

        Dim data = ds.RunQuery(PrepareSql(sql))


        If data.Rows.Count > 0 Then
            Dim row = data.Rows(0)
            Return New TORRANORImage(row("ID"), DirectCast(row("IMAGEDATA"), Byte()), New System.Windows.Size(row("WIDTH"), row("HEIGHT")), row("NAME").ToString(), row("EXT").ToString())
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function SelectImages(ds As ISHDataSource) As Dictionary(Of Guid, TORRANORImage)

        ' DISTINCT is needed because an image linked several times would otherwise come back once
        ' per link, and images.Add throws on a repeated ID.
        Dim sql As String = "select distinct i.* from ish_torranor.IMAGES_ASSIGN as asg" + vbCrLf
        sql += "left join ish_torranor.IMAGES as i on asg.IMAGEID = i.ID" + vbCrLf
        ' In LIKE the underscores are single-character wildcards, so they match any character at
        ' those positions, not just an underscore.
        sql += "where not asg.xkey like 'IMG_PRESENTER_%'" + vbCrLf

        Dim data = ds.RunQuery(PrepareSql(sql))
        Dim images As New Dictionary(Of Guid, TORRANORImage)

        If data.Rows.Count > 0 Then
            For Each drow As DataRow In data.Rows
                images.Add(drow("ID"), New TORRANORImage(drow("ID"), DirectCast(drow("IMAGEDATA"), Byte()), New System.Windows.Size(drow("WIDTH"), drow("HEIGHT")), drow("NAME").ToString(), drow("EXT").ToString()))
            Next
        End If

        Return images

    End Function

    Public Shared Function SelectAllImages(ds As ISHDataSource) As Dictionary(Of Guid, TORRANORImage)

        ' One entry per IMAGES row, whether or not the image is linked. The dictionary is empty
        ' when the table is.
        Dim sql As String = "select * from ish_torranor.IMAGES" + vbCrLf

        Dim data = ds.RunQuery(PrepareSql(sql))
        Dim images As New Dictionary(Of Guid, TORRANORImage)

        If data.Rows.Count > 0 Then
            For Each drow As DataRow In data.Rows
                images.Add(drow("ID"), New TORRANORImage(drow("ID"), DirectCast(drow("IMAGEDATA"), Byte()), New System.Windows.Size(drow("WIDTH"), drow("HEIGHT")), drow("NAME").ToString(), drow("EXT").ToString()))
            Next
        End If

        Return images

    End Function

    ''' <summary>
    ''' Erstellen eines neuen images
    ''' </summary>
    ''' <param name="ds">Datasource des images</param>
    ''' <param name="container">Der Infrastructure Container</param>
    ''' <param name="imageFile">Bitmapimage des images</param>
    ''' <returns>Guid der Erstellten Id</returns>
    Public Shared Function InsertImage(ds As ISHDataSource, container As InfrastructureContainer, imageFile As String) As Guid
        Dim bitmapImage = ImageFromFile(imageFile)
        ' For "logo.png", name becomes "logo" and extension ".png", including the dot.
        Dim name = Path.GetFileNameWithoutExtension(imageFile)
        Dim extension = Path.GetExtension(imageFile)

        Return InsertImage(ds, container, name, extension, bitmapImage)
    End Function

    ''' <summary>
    ''' Erstellen eines neuen images
    ''' </summary>
    ''' <param name="ds">Datasource des images</param>
    ''' <param name="container">Der Infrastructure Container</param>
    ''' <param name="name">Name des images</param>
    ''' <param name="extension">Dateiendung des images</param>
    ''' <param name="image">Bitmapimage des images</param>
    ''' <returns>Guid der Erstellten Id</returns>
    Public Shared Function InsertImage(ds As ISHDataSource, container As InfrastructureContainer, name As String, extension As String, image As BitmapImage) As Guid
        Dim sql As String = "INSERT INTO @schema.IMAGES (ID,NAME,EXT,IMAGEDATA,WIDTH,HEIGHT) VALUES "
        sql += "(@id,@name,@ext,@img,@width,@height)"
        ' The id is generated here, so it is known without querying after the insert.
        Dim id = Guid.NewGuid()

        ' BufferFromImage always re-encodes as PNG. IMAGEDATA therefore holds PNG bytes, while EXT
        ' keeps the extension of the source file, for example ".jpg".
        Dim img = BufferFromImage(image)

        Dim insParams As New List(Of DbParameter)
        insParams.Add(ds.GetNewParameter("@id", id))
        insParams.Add(ds.GetNewParameter("@name", name))
        insParams.Add(ds.GetNewParameter("@ext", extension))
        insParams.Add(ds.GetNewParameter("@img", img))
        ' Pixel dimensions, not device-independent Width/Height. A 192-pixel-wide bitmap saved at
        ' 192 DPI has PixelWidth 192 but Width 96.
        insParams.Add(ds.GetNewParameter("@width", image.PixelWidth))
        insParams.Add(ds.GetNewParameter("@height", image.PixelHeight))

        ds.ExcecuteNonQuery(PrepareSql(sql), insParams.ToArray())

        ' The row is read back so the cached TORRANORImage mirrors what was stored, not the bitmap
        ' passed in.
        container.Images.Add(id, SelectImage(ds, id))

        Return id
    End Function

    ''' <summary>
    ''' Aktualisieren eines Images
    ''' </summary>
    ''' <param name="ds">Datasource des images</param>
    ''' <param name="container">Der Infrastructure Container</param>
    ''' <param name="id">Guid des images</param>
    ''' <param name="imageFile">Bitmapimage des images</param>
    Public Shared Sub UpdateImage(ds As ISHDataSource, container As InfrastructureContainer, id As Guid, imageFile As String)
        Dim bitmapImage = ImageFromFile(imageFile)
        Dim name = Path.GetFileNameWithoutExtension(imageFile)
        Dim extension = Path.GetExtension(imageFile)

        UpdateImage(ds, container, id, name, extension, bitmapImage)
    End Sub

    ''' <summary>
    ''' Aktualisieren eines Images
    ''' </summary>
    ''' <param name="ds">Datasource des images</param>
    ''' <param name="container">Der Infrastructure Container</param>
    ''' <param name="id">Guid des images</param>
    ''' <param name="name">Name des images</param>
    ''' <param name="extension">Dateiendung des images</param>
    ''' <param name="image">Bitmapimage des images</param>
    Public Shared Sub UpdateImage(ds As ISHDataSource, container As InfrastructureContainer, id As Guid, name As String, extension As String, image As BitmapImage)
        UpdateImage(ds, container, id, name, extension, BufferFromImage(image))
    End Sub

    ''' <summary>
    ''' Aktualisieren eines Images
    ''' </summary>
    ''' <param name="ds">Datasource des images</param>
    ''' <param name="container">Der Infrastructure Container</param>
    ''' <param name="id">Guid des images</param>
    ''' <param name="name">Name des images</param>
    ''' <param name="extension">Dateiendung des images</param>
    ''' <param name="image">Bitmapimage des images</param>
    Public Shared Sub UpdateImage(ds As ISHDataSource, container As InfrastructureContainer, id As Guid, name As String, extension As String, image As Byte())
        Dim sql = "UPDATE @schema.IMAGES SET IMAGEDATA = @img, NAME=@name, EXT=@ext, WIDTH=@width, HEIGHT=@height WHERE ID = '" + id.ToString() + "'"
        Dim bitmapImage = ImageFromBuffer(image)

        Dim upParams As New List(Of DbParameter)
        upParams.Add(ds.GetNewParameter("@img", image))
        upParams.Add(ds.GetNewParameter("@name", name))
        upParams.Add(ds.GetNewParameter("@ext", extension))
        upParams.Add(ds.GetNewParameter("@width", bitmapImage.PixelWidth))
        upParams.Add(ds.GetNewParameter("@height", bitmapImage.PixelHeight))

        ds.ExcecuteNonQuery(PrepareSql(sql), upParams.ToArray())

        ' The row is read back so the cache entry for id mirrors what was stored.
        container.Images(id) = SelectImage(ds, id)
    End Sub


    ''' <summary>
    ''' Löschen eines images
    ''' </summary>
    ''' <param name="ds">Datasource des images</param>
    ''' <param name="container">Der Infrastructure Container</param>
    ''' <param name="imageId">Guid des images</param>
    Public Shared Sub DeleteImage(ds As ISHDataSource, container As InfrastructureContainer, imageId As Guid)
        ' An image is removed only once no link of any key refers to it. Callers must delete the
        ' links first or this throws.
        If Not HasImageAssignes(ds, imageId) Then
            ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.IMAGES WHERE id='" + imageId.ToString() + "'"))
            container.Images.Remove(imageId)
        Else
            Throw New InvalidOperationException("Image hat noch Zuweisungen.")
        End If
    End Sub

#End Region

#Region "Methods.Assignes"

    ''' <summary>
    ''' Laden einer imagezuweisung
    ''' </summary>
    ''' <param name="ds">Datasource der imagezuweisung</param>
    ''' <param name="container">Infrastructure container der imagezuweisung</param>
    ''' <param name="id">Guid der imagezuweisung</param>
    ''' <returns></returns>
    Public Shared Function SelectImageAssign(ds As ISHDataSource, container As InfrastructureContainer, id As Guid) As TORRANORImageAssign

        Dim sql = "SELECT * FROM @schema.IMAGES_ASSIGN WHERE ID='" + id.ToString() + "'"

        Dim data = ds.RunQuery(PrepareSql(sql))

        If data.Rows.Count > 0 Then
            Dim row = data.Rows(0)

            Dim wh As System.Windows.Size

            ' DBNull.ToString() returns an empty string. A missing WIDTH leaves wh at its default
            ' of 0 by 0, and HEIGHT is read only when WIDTH is present.
            If row("WIDTH").ToString() <> String.Empty Then
                wh = New System.Windows.Size(row("WIDTH"), row("HEIGHT"))
            End If

            Return New TORRANORImageAssign(container, row("ID"), row("IMAGEID"), row("XKEY"), row("XID"), row("IMAGE_STATE").ToString(), wh)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function SelectImageAssign(ds As ISHDataSource, appSpace As ApplicationSpace, xkey As String, xid As String) As TORRANORImageAssign

        Dim sql = "SELECT imga.* FROM @schema.IMAGES AS IMG" + vbCrLf
        ' The WHERE on imga columns drops every image without a matching link, so the LEFT JOIN
        ' returns only linked rows.
        sql += "Left JOIN @schema.images_assign as imga on img.id = imga.imageid" + vbCrLf
        sql += "where imga.xkey=@xkey and imga.xid = @xid"

        Dim selParams As New List(Of DbParameter)
        selParams.Add(ds.GetNewParameter("@xkey", xkey))
        selParams.Add(ds.GetNewParameter("@xid", xid))

        Dim data = ds.RunQuery(PrepareSql(sql), selParams.ToArray())

        If data IsNot Nothing AndAlso data.Rows.Count > 0 Then
            Dim row = data.Rows(0)

            ' Only the first matching row is used, and no size is passed to the assign.
            Return New TORRANORImageAssign(appSpace.InfrastructureContainer, row("ID"), row("IMAGEID"), row("XKEY"), row("XID"), row("IMAGE_STATE").ToString())
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function SelectImageAssignes(ds As ISHDataSource, infrastructureContainer As InfrastructureContainer) As Dictionary(Of Guid, TORRANORImageAssign)

        Dim sql = "SELECT * FROM @schema.IMAGES_ASSIGN"

        Dim data = ds.RunQuery(PrepareSql(sql))
        Dim assigns As New Dictionary(Of Guid, TORRANORImageAssign)

        If data.Rows.Count > 0 Then
            For Each row As DataRow In data.Rows
                Dim wh As New System.Windows.Size(0, 0)

                If row("WIDTH").ToString() <> String.Empty Then
                    wh = New System.Windows.Size(row("WIDTH"), row("HEIGHT"))
                End If

                Dim ia As TORRANORImageAssign = New TORRANORImageAssign(infrastructureContainer, row("ID"), row("IMAGEID"), row("XKEY"), row("XID"), row("IMAGE_STATE").ToString(), wh)
                assigns.Add(ia.Id, ia)
            Next
        End If

        Return assigns

    End Function

    Public Shared Function SelectImageAssignes(ds As ISHDataSource, container As InfrastructureContainer, xkey As String, imageId As Guid, xid As String) As Dictionary(Of Guid, TORRANORImageAssign)

        Dim sql = "SELECT * FROM @schema.IMAGES_ASSIGN WHERE xkey=@xkey and imageid=@imageid and xid=@xid"

        Dim selParams As New List(Of DbParameter)
        selParams.Add(ds.GetNewParameter("@xkey", xkey))
        selParams.Add(ds.GetNewParameter("@imageid", imageId))
        selParams.Add(ds.GetNewParameter("@xid", xid))

        Dim data = ds.RunQuery(PrepareSql(sql), selParams.ToArray())

        Dim assigns As New Dictionary(Of Guid, TORRANORImageAssign)

        ' Only the first matching row is kept, so the dictionary holds at most one entry even when
        ' several links match.
        If data.Rows.Count > 0 Then
            Dim row = data.Rows(0)
            Dim wh As New System.Windows.Size(0, 0)

            If row("WIDTH").ToString() <> String.Empty Then
                wh = New System.Windows.Size(row("WIDTH"), row("HEIGHT"))
            End If

            Dim ia As TORRANORImageAssign = New TORRANORImageAssign(container, row("ID"), row("IMAGEID"), row("XKEY"), row("XID"), row("IMAGE_STATE").ToString(), wh)

            assigns.Add(ia.Id, ia)
        End If

        Return assigns

    End Function

    ''' <summary>
    ''' Laden eines zugewiesenen Images
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <param name="xkey">ObjectDependencies.Key</param>
    ''' <param name="xid">ObjectDependencies.ID</param>
    ''' <returns></returns>
    Public Shared Function SelectAssignedImage(ds As ISHDataSource, xkey As String, xid As String) As Dictionary(Of Guid, BitmapImage)

        Dim sql = "SELECT img.* FROM @schema.IMAGES AS IMG" + vbCrLf
        sql += "Left JOIN @schema.images_assign as imga on img.id = imga.imageid" + vbCrLf
        sql += "where imga.xkey=@xkey and imga.xid = @xid"

        Dim selParams As New List(Of DbParameter)
        selParams.Add(ds.GetNewParameter("@xkey", xkey))
        selParams.Add(ds.GetNewParameter("@xid", xid))

        Dim data = ds.RunQuery(PrepareSql(sql), selParams.ToArray())

        Dim dic As New Dictionary(Of Guid, BitmapImage)

        ' An image linked twice to the same key/id pair appears twice here, and Add throws on the
        ' repeated id. No links gives an empty dictionary.
        For Each rw As DataRow In data.Rows
            dic.Add(rw("id"), ImageFromBuffer(rw("imagedata")))
        Next

        Return dic

    End Function

    ''' <summary>
    ''' Erstellen einer neuen imagezuweisung
    ''' </summary>
    ''' <param name="ds">Datasource der imagezuweisung</param>
    ''' <param name="container">InfrastructureContainer der imagezuweisung</param>
    ''' <param name="fileName">Bitmapimage der imagezuweisung</param>
    ''' <param name="xkey">Der key zu dem das image zugewiesen werden soll</param>
    ''' <param name="xid">Der Id zu dem das image zugewiesen werden soll</param>
    ''' <returns>Guid der neu erstellten imagezuweisung</returns>
    Public Shared Function InsertAndAssignImage(ds As ISHDataSource, container As InfrastructureContainer, fileName As String, xkey As String, xid As String) As Guid
        Dim bitmapImage = ImageFromFile(fileName)
        Dim name = Path.GetFileNameWithoutExtension(fileName)
        Dim extension = Path.GetExtension(fileName)

        Return InsertAndAssignImage(ds, container, name, extension, bitmapImage, xkey, xid)
    End Function

    ''' <summary>
    ''' Erstellen einer neuen imagezuweisung
    ''' </summary>
    ''' <param name="ds">Datasource der imagezuweisung</param>
    ''' <param name="container">InfrastructureContainer der imagezuweisung</param>
    ''' <param name="name">Name der imagezuweisung</param>
    ''' <param name="extension">Dateiendung der imagezuweisung</param>
    ''' <param name="image">Bitmapimage der imagezuweisung</param>
    ''' <param name="xkey">Der key zu dem das image zugewiesen werden soll</param>
    ''' <param name="xid">Der Id zu dem das image zugewiesen werden soll</param>
    ''' <returns>Guid der neu erstellten imagezuweisung</returns>
    Public Shared Function InsertAndAssignImage(ds As ISHDataSource, container As InfrastructureContainer, name As String, extension As String, image As BitmapImage, xkey As String, xid As String) As Guid

        ' All images linked to the pair are returned. The first key is treated as the current
        ' image.
        Dim imageDic = SelectAssignedImage(ds, xkey, xid)
        Dim imageId As Guid

        If imageDic.Count = 0 Then
            imageId = InsertImage(ds, container, name, extension, image)
            AssignImage(ds, container, xkey, imageId, xid)
        Else
            ' An existing link is reused. The first linked image's data is overwritten in place
            ' and no new link is created, so every other key/id pair linked to that same image
            ' sees the new picture too.
            UpdateImage(ds, container, imageDic.Keys(0), name, extension, image)
            imageId = imageDic.Keys(0)
        End If

        Return imageId
    End Function

    Public Shared Sub AssignImage(ds As ISHDataSource, container As InfrastructureContainer, xkey As String, imageId As Guid, xid As String)

        Dim sql As String = "INSERT INTO @schema.IMAGES_ASSIGN (ID,XKEY,IMAGEID,XID) VALUES "
        sql += "(@id,@xkey,@imageid,@xid)"
        Dim id = Guid.NewGuid()

        Dim insParams As New List(Of DbParameter)
        insParams.Add(ds.GetNewParameter("@id", id))
        insParams.Add(ds.GetNewParameter("@xkey", xkey))
        insParams.Add(ds.GetNewParameter("@imageid", imageId))
        insParams.Add(ds.GetNewParameter("@xid", xid))

        ds.ExcecuteNonQuery(PrepareSql(sql), insParams.ToArray())

        ' The row is read back so the cached assign carries the column values as stored, including
        ' those this insert does not set.
        Dim imga As TORRANORImageAssign = SelectImageAssign(ds, container, id)

        container.AddAssign(imga)

    End Sub

    ''' <summary>
    ''' Löscht eine imagezuweisung
    ''' </summary>
    ''' <param name="ds">Datasource der imagezuweisung</param>
    ''' <param name="container">InfrastructureContainer der imagezuweisung</param>
    ''' <param name="xkey">Der key zu dem das image zugewiesen ist</param>
    ''' <param name="imageId">Die imageid der image assign</param>
    ''' <param name="xid">Der Id zu dem das image zugewiesen ist</param>
    Public Shared Sub DeleteImageAssign(ds As ISHDataSource, container As InfrastructureContainer, xkey As String, imageId As Guid, xid As String)

        ' Cached entries are removed before the database rows are deleted.
        Dim imga = SelectImageAssignes(ds, container, xkey, imageId, xid)

        For Each ia As TORRANORImageAssign In imga.Values
            container.RemoveImageAssign(ia)
        Next

        Dim delParams As New List(Of DbParameter)
        delParams.Add(ds.GetNewParameter("@xkey", xkey))
        delParams.Add(ds.GetNewParameter("@imageid", imageId))
        delParams.Add(ds.GetNewParameter("@xid", xid))

        ds.ExcecuteNonQuery(PrepareSql("DELETE FROM @schema.IMAGES_ASSIGN WHERE xkey=@xkey and imageid=@imageid and xid=@xid"), delParams.ToArray())

        'Wenn keine Zuweisung mehr besteht, kann man das Bild auch gleich löschen
        If Not HasImageAssignes(ds, imageId) Then
            DeleteImage(ds, container, imageId)
        End If

    End Sub

    ''' <summary>
    ''' Removes every link of the key/id pair, then every image that is no longer linked anywhere.
    ''' </summary>
    Public Shared Sub DeleteImageAssignAndImage(ds As ISHDataSource, container As InfrastructureContainer, xkey As String, xid As String)

        Dim imgs = SelectAssignedImage(ds, xkey, xid)

        For Each id As Guid In imgs.Keys
            DeleteImageAssign(ds, container, xkey, id, xid)
        Next

        For Each id As Guid In imgs.Keys
            'Wenn keine Zuweisung mehr besteht, kann man das Bild auch gleich löschen
            If Not HasImageAssignes(ds, id) Then
                DeleteImage(ds, container, id)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Gibt zurück ob eine imageid mit einem Key noch zugewiesen ist
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <param name="xkey">Images_assign.XKEY - ObjectDependencies.Key</param>
    ''' <param name="imageId">Imageid </param>
    ''' <param name="xid">Images_assign.XID - ObjectDependencies.ID</param>
    ''' <returns>True wenn eine Zuweisung noch besteht</returns>
    Public Shared Function HasImageAssignes(ds As ISHDataSource, xkey As String, imageId As Guid, xid As String)

        ' True only for this exact key, image and id combination.
        Dim sql = "SELECT ISNull(COUNT(*),0) FROM @schema.IMAGES_ASSIGN WHERE XKEY=@xkey AND IMAGEID=@imageid AND XID=@xid"

        Dim selParams As New List(Of DbParameter)
        selParams.Add(ds.GetNewParameter("@xkey", xkey))
        selParams.Add(ds.GetNewParameter("@imageid", imageId))
        selParams.Add(ds.GetNewParameter("@xid", xid))


        Return ds.GetValue(PrepareSql(sql), selParams.ToArray()) > 0

    End Function

    ''' <summary>
    ''' Gibt zurück ob ein key noch Imageassigns besitzt
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <param name="xkey">Images_assign.XKEY - ObjectDependencies.Key</param>
    ''' <param name="xid">Images_assign.XID - ObjectDependencies.ID</param>
    ''' <returns>True wenn noch Zuweisungen bestehen</returns>
    Public Shared Function HasImageAssignes(ds As ISHDataSource, xkey As String, xid As String)

        ' True if the key/id pair still has any image linked.
        Dim sql = "SELECT ISNull(COUNT(*),0) FROM @schema.IMAGES_ASSIGN WHERE XKEY=@xkey AND XID=@xid"

        Dim selParams As New List(Of DbParameter)
        selParams.Add(ds.GetNewParameter("@xkey", xkey))
        selParams.Add(ds.GetNewParameter("@xid", xid))

        Return ds.GetValue(PrepareSql(sql), selParams.ToArray()) > 0

    End Function

    ''' <summary>
    ''' Gibt zurück ob eine imageid anderswo (key-id-kombination) noch zugewiesen ist
    ''' </summary>
    ''' <param name="ds">Datasource</param>
    ''' <param name="imageId">Imageid </param>
    ''' <returns>True wenn eine Zuweisung noch besteht</returns>
    Public Shared Function HasImageAssignes(ds As ISHDataSource, imageId As Guid)

        ' True if the image is still linked under any key/id pair.
        Dim sql = "SELECT ISNull(COUNT(*),0) FROM @schema.IMAGES_ASSIGN WHERE imageid='" + imageId.ToString() + "'"

        Return ds.GetValue(PrepareSql(sql)) > 0

    End Function

#End Region

#Region "Methods.Converting"

    Public Shared Function ImageFromFile([file] As String) As BitmapImage

        Dim b As New BitmapImage()
        b.BeginInit()
        ' OnLoad decodes the whole file during EndInit, so the file is not held open once the
        ' bitmap exists.
        b.CacheOption = BitmapCacheOption.OnLoad
        b.UriSource = New Uri([file])
        b.EndInit()

        Return b

    End Function

    Public Shared Function ImageFromImage(image As System.Drawing.Image) As BitmapImage

        ' Saving as PNG first lets WPF decode any System.Drawing image through a single format.
        Dim ms As New MemoryStream()
        image.Save(ms, ImageFormat.Png)
        ms.Position = 0

        Dim b As New BitmapImage()
        b.BeginInit()
        ' The stored pixel format and colors are kept as they are, instead of being converted
        ' through an embedded color profile.
        b.CreateOptions = BitmapCreateOptions.IgnoreColorProfile Or BitmapCreateOptions.PreservePixelFormat

        ' OnLoad makes EndInit read the stream completely. Without it, disposing ms below would
        ' leave the bitmap reading from a closed stream.
        b.CacheOption = BitmapCacheOption.OnLoad

        b.StreamSource = ms

        b.EndInit()
        ' Freezing makes the bitmap read-only and usable from threads other than the one that
        ' created it.
        b.Freeze()

        ms.Dispose()

        Return b

    End Function

    Public Shared Function ImageFromBuffer(buffer As Byte()) As BitmapImage

        Dim ms As New MemoryStream(buffer)
        Dim b As New BitmapImage()
        b.BeginInit()
        ' The MemoryStream stays referenced by StreamSource and is never disposed here. GetIcon
        ' reads the picture back from it.
        b.StreamSource = ms
        b.EndInit()

        Return b

    End Function

    Public Shared Function BufferFromImage(image As BitmapImage) As Byte()

        Dim res As Byte() = Nothing

        Using ms = New MemoryStream()

            ' Only one frame is encoded, so a multi-frame source is reduced to the frame passed
            ' in.
            Dim encoder As New PngBitmapEncoder()

            encoder.Frames.Add(BitmapFrame.Create(CType(image, BitmapSource)))

            encoder.Save(ms)
            res = ms.ToArray()
            ms.Close()
        End Using


        Return res

    End Function

    ''' <summary>
    ''' Only a BitmapImage whose StreamSource is still readable can be converted. Images from
    ''' ImageFromFile use UriSource and have no stream. Any other ImageSource type returns Nothing.
    ''' </summary>
    Public Shared Function GetIcon(ImageSource As System.Windows.Media.ImageSource) As System.Drawing.Icon

        If TypeOf ImageSource Is BitmapImage Then

            ' The two True arguments turn on embedded color management and validation of the image
            ' data.
            Using BM As System.Drawing.Bitmap = System.Drawing.Image.FromStream(CType(ImageSource, BitmapImage).StreamSource, True, True)
                ' GetHicon creates an unmanaged icon handle. Icon.FromHandle does not take ownership
                ' of it, so the handle remains the caller's to release.
                Dim icon = BM.GetHicon

                Return System.Drawing.Icon.FromHandle(icon)
            End Using

        End If

        Return Nothing

    End Function

#End Region

End Class
