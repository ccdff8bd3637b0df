' A WPF dialog that edits one text value, or fills it with the total file sizes of dropped files
' and folders, grouped by format. Init sets the starting text, and the focus handlers swap the "Не
' указано" placeholder in and out. The button copies the box text into NowData, while Escape puts
' InitData back, so the caller reads NowData after the window closes. A drop runs getDatesOfPaths
' on a pool thread to fill DataOfAutosearch, then writes the formatted lines to the box through
' the Dispatcher.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class FileDataEditWi
    ''' <summary>
    ''' Value given to Init, with empty replaced by the placeholder; Escape returns it unchanged.
    ''' </summary>
    Private InitData As String
    Public NowData As String
    ''' <summary>
    ''' Extension to display group. Several extensions map to one group (.obj/.mtl, .ma/.mb), so
    ''' their sizes add up together. Keys match case-sensitively, so ".FBX" falls into the generic
    ''' "Файлы (.FBX)" group.
    ''' </summary>
    Private DataOfExt As Dictionary(Of String, String)
    ''' <summary>
    ''' Group name to total bytes, recreated on every drop before the walk starts.
    ''' </summary>
    Private DataOfAutosearch As Dictionary(Of String, Double)
    Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        tb1.FontSize = getVSize(tb1.FontSize)
        myData.FontSize = getVSize(myData.FontSize)
        DataOfExt = New Dictionary(Of String, String) From {
            {".fbx", "Autodesk FBX (.fbx)"},
            {".obj", "Геометрия (.obj, .mtl)"},
            {".mtl", "Геометрия (.obj, .mtl)"},
            {".dwg", "AutoCAD (.dwg)"},
            {".3ds", "3D Studio (.3ds)"},
            {".max", "Autodesk 3ds Max (.max)"},
            {".dae", "Collada (.dae)"},
            {".stl", "Stereolithography (.stl)"},
            {".blend", "Blender (.blend)"},
            {".c4d", "Cinema 4D (.c4d)"},
            {".dxf", "Autodesk DXF (.dxf)"},
            {".gsm", "ArchiCAD (.gsm)"},
            {".lwo", "Lightwave (.lwo)"},
            {".ma", "Maya (.ma, .mb)"},
            {".mb", "Maya (.ma, .mb)"},
            {".ms3d", "MilkShape (.ms3d)"},
            {".skp", "Sketchup (.skp)"},
            {".xsi", "Softimage (.xsi)"},
            {".sldprt", "SolidWorks (.sldprt)"},
            {".ztl", "Zbrush (.ztl)"}
        }
    End Sub

    Private Sub SizeEditWi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        myData.Focus()
    End Sub

    Private Sub ExitSelect_Click(sender As Object, e As RoutedEventArgs) Handles ExitSelect.Click
        NowData = myData.Text
        Close()
    End Sub
    ''' <summary>
    ''' Call before showing the window. An omitted or empty argument becomes the placeholder, so
    ''' Escape then also returns the placeholder.
    ''' </summary>
    Sub Init(Optional InitFData As String = "")
        InitData = InitFData
        If String.IsNullOrEmpty(InitData) Then
            InitData = "Не указано"
            myData.Text = InitData
        Else
            myData.Text = InitData
        End If
    End Sub
    Private Sub myAutoData_Drop(sender As Object, e As DragEventArgs) Handles myDataDrop.Drop
        Dim filePaths() As String = e.Data.GetData(DataFormats.FileDrop)
        ' The walk runs off the UI thread so large folders don't freeze the window. Controls are
        ' touched only inside Dispatcher.Invoke.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             DataOfAutosearch = New Dictionary(Of String, Double)
                                             For Each PatchFile In filePaths
                                                 getDatesOfPaths(PatchFile)
                                             Next
                                             Dim DoAr() As KeyValuePair(Of String, Double) = DataOfAutosearch.ToArray
                                             NowData = ""
                                             For Each mpos In DoAr
                                                 ' Each group becomes one line of the formatted
                                                 ' total, a separator and the group name.
                                                 NowData += getStringFromByte(mpos.Value, 1, 2, 2, 3, 4) & " =      " & mpos.Key & vbCrLf
                                             Next
                                             ' Removes the trailing vbCrLf (two characters) left
                                             ' by the last line. When nothing was found NowData
                                             ' stays "", and the check skips the Remove.
                                             If NowData.Length > 1 Then NowData = NowData.Remove(NowData.Length - 2)
                                             Dispatcher.Invoke(Sub()
                                                                   myData.Text = NowData
                                                               End Sub)
                                         Catch ex As Exception
                                             Console.WriteConsole("Ошибка 16: Не удалось получить информацию о файлах. Причина - " & ex.Message, 1, 0)
                                             Dispatcher.Invoke(Sub()
                                                                   myData.Text = "Ошибка 16: Не удалось получить информацию о файлах. Причина - " & ex.Message
                                                               End Sub)
                                         End Try
                                     End Sub)
    End Sub
    ''' <summary>
    ''' Recursive: a folder first descends into its subfolders, then adds its own files. A plain
    ''' file path is handled by the second block. Example: a folder holding a.obj (100 bytes) and
    ''' sub\b.mtl (50 bytes) yields one group "Геометрия (.obj, .mtl)" = 150. A file with no
    ''' extension lands in "Файлы ()".
    ''' </summary>
    Private Sub getDatesOfPaths(PathStr As String)
        If FileIO.FileSystem.DirectoryExists(PathStr) Then
            For Each mpath In FileIO.FileSystem.GetDirectories(PathStr)
                getDatesOfPaths(mpath)
            Next
            For Each ffile In FileIO.FileSystem.GetFiles(PathStr)
                Dim mfinfo As IO.FileInfo = FileIO.FileSystem.GetFileInfo(ffile)
                Dim nameOfExt As String
                If DataOfExt.ContainsKey(mfinfo.Extension) Then
                    nameOfExt = DataOfExt(mfinfo.Extension)
                Else
                    nameOfExt = "Файлы (" & mfinfo.Extension & ")"
                End If
                ' The first file of a group adds the key, and later files add to its total.
                If DataOfAutosearch.ContainsKey(nameOfExt) Then
                    DataOfAutosearch(nameOfExt) += mfinfo.Length
                Else
                    DataOfAutosearch.Add(nameOfExt, mfinfo.Length)
                End If
            Next
        End If
        If FileIO.FileSystem.FileExists(PathStr) Then
            Dim mfinfo As IO.FileInfo = FileIO.FileSystem.GetFileInfo(PathStr)
            Dim nameOfExt As String
            If DataOfExt.ContainsKey(mfinfo.Extension) Then
                nameOfExt = DataOfExt(mfinfo.Extension)
            Else
                nameOfExt = "Файлы (" & mfinfo.Extension & ")"
            End If
            If DataOfAutosearch.ContainsKey(nameOfExt) Then
                DataOfAutosearch(nameOfExt) += mfinfo.Length
            Else
                DataOfAutosearch.Add(nameOfExt, mfinfo.Length)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Escape discards edits and hands back the starting value.
    ''' </summary>
    Private Sub SizeEditWi_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            NowData = InitData
            Close()
        End If
    End Sub

    Private Sub EditBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles myData.GotFocus
        ' Clears the placeholder so typing starts from an empty box.
        If myData.Text = "Не указано" Then
            myData.Text = ""
        End If
    End Sub

    Private Sub EditBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles myData.LostFocus
        ' Restores the placeholder if the user leaves the box empty, so NowData never comes back
        ' as "" from the button.
        If String.IsNullOrEmpty(myData.Text) Then
            myData.Text = "Не указано"
        End If
    End Sub
End Class
