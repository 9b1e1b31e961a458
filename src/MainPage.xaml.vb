' Runs a camera page: a countdown triggers a JPEG capture into the PhotoImage folder of the
' Pictures library, that folder's files are shown as a gallery, and a selected photo can be
' previewed and uploaded. Every step reopens the folder with OpenIfExists, so it is created on
' first use. myPictureFiles is re-read by the gallery, selection and upload code, and Index, set
' on selection, tells the upload which file to send. After a capture, the gallery is rebuilt only
' once MediaElement1 finishes playing. A successful upload appends the generated name to an XML
' list in the Documents library.
Imports WinRTXamlToolkit.Controls
Imports Windows.Media.Capture
Imports Windows.Media.MediaProperties
Imports Windows.Storage
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Media.Imaging
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices.WindowsRuntime
Imports Windows.Foundation
Imports Windows.Foundation.Collections
Imports Windows.UI.Xaml.Navigation
Imports Windows.Networking.BackgroundTransfer
Imports Windows.Data.Xml.Dom


''' <summary>
''' それ自体で使用できる空白ページまたはフレーム内に移動できる空白ページ。
''' </summary>
Public NotInheritable Class MainPage
    Inherits Page

    ''' <summary>
    ''' Latest listing of PhotoImage, replaced on each read, so its order is whatever GetFilesAsync
    ''' returned last.
    ''' </summary>
    Private myPictureFiles As IReadOnlyList(Of IStorageFile)
    Private myMediaCapture As New MediaCapture
    ''' <summary>
    ''' Gallery position chosen in GridView1_SelectionChanged; uploadButton_Click applies it to a
    ''' freshly read listing.
    ''' </summary>
    Dim Index As Integer

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        TextBlock1.Text = String.Empty

        ' The countdown length; its completion event is what starts the capture.
        CountdownControl1.Seconds = 5
    End Sub

    Private Sub CountdownControl1_CountdownComplete(sender As Object, e As RoutedEventArgs) Handles CountdownControl1.CountdownComplete
        '指定した秒数が終わった時に写真を撮り、保存、
        '「保存しました。」と文字を出力
        MediaElement1.Play()
        TextBlock1.Text = "保存しました。"
        ' The gallery is not refreshed here; MediaElement1_MediaEnded reloads it after playback.
        PhotoSave()

    End Sub

    Private Sub MediaElement1_MediaEnded(sender As Object, e As RoutedEventArgs) Handles MediaElement1.MediaEnded
        TextBlock1.Text = "保存しました。"
        ' Rewinding lets the next Play start from the beginning.
        MediaElement1.Position = TimeSpan.Zero
        ' AddPhoto only appends, so without this clear every existing image would appear twice.
        GridView1.Items.Clear()
        AddPhoto()

    End Sub

    'ビデオの呼び出し部分
    Protected Overrides Async Sub OnNavigatedTo(e As Navigation.NavigationEventArgs)

        ' Capture must be initialized before the preview starts and before PhotoSave can
        ' capture. Without a camera, or with access denied, the countdown button is disabled
        ' and the gallery still loads.
        Try
            Await myMediaCapture.InitializeAsync()

            CaptureElement1.Source = myMediaCapture
            Await myMediaCapture.StartPreviewAsync() '画像を表示
        Catch ex As Exception
            Button1.IsEnabled = False
            TextBlock1.Text = ex.Message
        End Try

        AddPhoto() '写真を載せる

    End Sub

    Private Async Sub AddPhoto()

        Dim picturesFolder As StorageFolder = KnownFolders.PicturesLibrary
        Dim folder As StorageFolder = Await picturesFolder.CreateFolderAsync(
            "PhotoImage", CreationCollisionOption.OpenIfExists)
        Me.myPictureFiles = Await folder.GetFilesAsync()

        For Each file As IStorageFile In Me.myPictureFiles
            Dim bi As New BitmapImage()
            ' The stream is closed once the image has loaded.
            Using stream As Windows.Storage.Streams.IRandomAccessStream = Await file.OpenReadAsync()
                Await bi.SetSourceAsync(stream)
            End Using
            Dim image As New Image() With {
                             .Width = 320.0,
                             .Height = 240.0,
                             .Source = bi
                                         }
            ' Gallery items follow the listing order, which the selection handler's index depends
            ' on.
            GridView1.Items.Add(image)
        Next

    End Sub

    Private Async Sub PhotoSave()

        Dim picturesFolder As StorageFolder = KnownFolders.PicturesLibrary

        Dim folder As StorageFolder = Await picturesFolder.CreateFolderAsync("PhotoImage", CreationCollisionOption.OpenIfExists)

        ' The name is the local time as 14 digits (year, month, day, 24-hour hour, minutes,
        ' seconds). With CreateFileAsync's default collision option, a second capture within the
        ' same second fails because the file already exists.
        Dim myPictureFile As StorageFile = Await folder.CreateFileAsync(DateTime.Now.ToString("yyyyMMddHHmmss") & ".jpg")
        Dim properties As ImageEncodingProperties = New ImageEncodingProperties()
        properties.Subtype = "jpeg"
        properties.Width = 640
        properties.Height = 480

        ' Writes a 640x480 JPEG into the file just created.
        Await myMediaCapture.CapturePhotoToStorageFileAsync(properties, myPictureFile)

    End Sub

    Private Async Sub GridView1_SelectionChanged(sender As Object,
                                                 e As SelectionChangedEventArgs) Handles GridView1.SelectionChanged
        Try
            messageTextBlock.Visibility = Visibility.Collapsed
            Index = GridView1.SelectedIndex
            ' Upload stays off until the chosen image has loaded, so a failed load leaves it
            ' disabled.
            uploadButton.IsEnabled = False

            Dim myPicturesLibrary As StorageFolder = KnownFolders.PicturesLibrary
            Dim folder As StorageFolder = Await myPicturesLibrary.CreateFolderAsync("PhotoImage", CreationCollisionOption.OpenIfExists)
            myPictureFiles = Await folder.GetFilesAsync()

            Dim bi As New BitmapImage()
            ' Index is the gallery's selected position and is assumed to match the order
            ' GetFilesAsync returns now. SelectedIndex is -1 when the gallery is cleared, so
            ' this line throws, and the Catch clears the preview with upload left disabled.
            Using stream As Windows.Storage.Streams.IRandomAccessStream = Await myPictureFiles(Index).OpenReadAsync()
                Await bi.SetSourceAsync(stream)
            End Using
            Image1.Source = bi '画像を表示

            uploadButton.IsEnabled = True
        Catch
            Image1.Source = Nothing
        End Try

    End Sub


    Private Async Sub uploadButton_Click(sender As Object, e As RoutedEventArgs) Handles uploadButton.Click

        Dim validUriFrom As String

        Dim date1 As Date = Date.Now
        ' The server-side name is a fresh timestamp, not the stored file's name; dummyTextBox
        ' carries it on to the XML step.
        Dim uploadFileName As String = date1.ToString("yyyyMMddHHmmss") & ".jpg"

        validUriFrom =
            String.Format("{0}/ImageFileUpload/Default.aspx?filename={1}",
                          Application.Current.Resources("ServerName"), uploadFileName)
        dummyTextBox.Text = uploadFileName

        Dim folder As StorageFolder = Await KnownFolders.PicturesLibrary _
            .CreateFolderAsync("PhotoImage", CreationCollisionOption.OpenIfExists)
        Me.myPictureFiles = Await folder.GetFilesAsync()
        ' Uses the position from the last selection against this new listing.
        Dim myPicture As StorageFile = myPictureFiles(Index)

        Dim uploader As BackgroundUploader = New BackgroundUploader()

        'サーバーログインのアカウントとパスワードは、資格情報保管ボックスにサーバー名で保存したものを設定
        For Each cred As Windows.Security.Credentials.PasswordCredential In
                New Windows.Security.Credentials.PasswordVault().RetrieveAll()
            ' Only vault entries whose resource equals ServerName apply; if several match, the
            ' last one wins. RetrievePassword fills in the password, which RetrieveAll leaves
            ' empty.
            If cred.Resource = CStr(Application.Current.Resources("ServerName")) Then
                cred.RetrievePassword()
                uploader.ServerCredential = cred
            End If
        Next
        'アップロード方法の設定　POST
        uploader.Method = "POST"

        uploader.SetRequestHeader("Content-Type", "multipart/form-data")
        uploader.SetRequestHeader("JPEG", "image/jpg")

        ' A ServerName that does not produce an absolute URI throws here, before the Try below.
        Dim uri As Uri = New Uri(validUriFrom, UriKind.Absolute)
        Dim uploadop As UploadOperation = uploader.CreateUpload(uri, myPicture)

        '■実行(アップロード)
        ' A failed upload shows its reason and adds nothing to the list.
        Try
            Await uploadop.StartAsync()
        Catch ex As Exception
            TextBlock1.Text = ex.Message
            Return
        End Try

        ''XMLファイルを編集する部分
        Dim xmlFile As StorageFile = Await KnownFolders.
            DocumentsLibrary.GetFileAsync("ImageFileList.xml")

        ' DTDs are allowed, but external resources are not fetched while loading.
        Dim loadSettings As XmlLoadSettings = New XmlLoadSettings
        loadSettings.ProhibitDtd = False
        loadSettings.ResolveExternals = False
        Dim doc1 As Windows.Data.Xml.Dom.XmlDocument =
                    Await Windows.Data.Xml.Dom.XmlDocument.LoadFromFileAsync(xmlFile, loadSettings)

        Dim parentnode1 As Windows.Data.Xml.Dom.XmlElement = doc1.DocumentElement 'ノードを取得
        Dim newNode As Windows.Data.Xml.Dom.XmlElement = doc1.CreateElement("画像名") 'ノードを作成
        newNode.InnerText = dummyTextBox.Text
        ' The new element becomes the last child of the root.
        parentnode1.AppendChild(newNode)

        ' Overwrites the same file; messageTextBlock is shown only after the upload and this save
        ' both finish.
        Await doc1.SaveToFileAsync(xmlFile)

        messageTextBlock.Visibility = Visibility.Visible
    End Sub
End Class
