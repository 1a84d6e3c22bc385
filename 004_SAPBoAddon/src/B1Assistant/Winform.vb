' Shows Windows Forms open, save and folder dialogs over the client's main window. Each dialog
' runs on its own STA thread. The shared WinFormDialogSetting object passes the title, filter and
' default name in, and passes the chosen path back out through FileName. Each Get method starts a
' thread on one of the Show methods, waits for it with Join, and then reads FileName. The calls
' are therefore synchronous for the caller, and they share that single object.
Imports System.Windows.Forms

Namespace B1Assistant
''' <summary>
''' 驱赐对话框模块
''' </summary>
''' <remarks></remarks>
Public Class WinForm

    ''' <summary>
    ''' SBO application object
    ''' </summary>
    ''' <remarks>SBO application object</remarks>
    Public Shared SBOApp As SAPbouiCOM.Application
    ''' <summary>
    ''' SBO company object
    ''' </summary>
    ''' <remarks>sbo company object</remarks>
    Public Shared SBOCompany As SAPbobsCOM.Company

    ''' <summary>
    ''' The shared objects are copied from B1Connections on first use. A missing connection throws
    ''' here and leaves the class unusable for the rest of the process.
    ''' </summary>
    Shared Sub New()

        If B1Connections.CreateInstance.SBOApp Is Nothing Then Throw New Exception("Sbo Application Object is not initialized.")
        If B1Connections.CreateInstance.SBOCompany Is Nothing Then Throw New Exception("Sbo Company Object is not initialized.")

        SBOApp = B1Connections.CreateInstance.SBOApp
        SBOCompany = B1Connections.CreateInstance.SBOCompany

    End Sub


    Public Shared Property WinFormDialogSetting() As WinFormDialogSetting

        Get
            Return _DialogSetting
        End Get
        Set(ByVal value As WinFormDialogSetting)
            _DialogSetting = value
        End Set
    End Property

    ''' <summary>
    ''' One settings object is shared by every dialog and every caller. Concurrent dialog calls
    ''' would overwrite each other's FileName.
    ''' </summary>
    Public Shared _DialogSetting As New WinFormDialogSetting

    Public Shared Function WinForm_GetOpenFileName() As String

        Dim newThread As New Threading.Thread(AddressOf WinForm_ShowOpenFileDialog)
        ' FileName is cleared first, so a cancelled dialog or a caught error returns "" rather
        ' than an earlier path.
        WinFormDialogSetting.FileName = ""

        ' A thread that has not yet been started is never alive, so the dialog branch is the one
        ' that runs.
        If newThread.IsAlive Then
            Return Nothing
        Else
            ' File dialogs need a single-threaded apartment, and the thread's apartment must be
            ' set before Start.
            newThread.SetApartmentState(Threading.ApartmentState.STA)
            newThread.Start()
            ' Join blocks until the dialog closes, so FileName holds the result once it returns.
            newThread.Join()
        End If


        Return WinFormDialogSetting.FileName
    End Function

    Public Shared Sub WinForm_GetOpenFileName(ByVal formUID As String, ByVal itemUid As String)
        Try
            Dim sboForm As SAPbouiCOM.Form = SBOApp.Forms.Item(formUID)
            Dim sboText As SAPbouiCOM.EditText
            Dim newThread As New Threading.Thread(AddressOf WinForm_ShowOpenFileDialog)
            WinFormDialogSetting.FileName = ""

            If newThread.IsAlive Then
            Else
                newThread.SetApartmentState(Threading.ApartmentState.STA)
                newThread.Start()
                newThread.Join()
                ' The chosen path is written into the form's EditText while the form is frozen.
                ' Finally unfreezes the form even if the assignment throws.
                sboText = CType(sboForm.Items.Item(itemUid).Specific, SAPbouiCOM.EditText)
                sboForm.Freeze(True)
                Try
                    sboText.Value = WinFormDialogSetting.FileName
                Finally
                    sboForm.Freeze(False)
                End Try
            End If

        Catch ex As Exception
            Throw New Exception("OpenFileDialogByThread  faild. " + ex.Message)
        End Try

    End Sub

    Public Shared Function WinForm_GetSaveFileName() As String

        Try
            ' FileName is not cleared first here. Whatever it holds is used as the default name in
            ' the save dialog, and it is returned unchanged if the dialog never opens.
            Dim newThread As New Threading.Thread(AddressOf WinForm_ShowSaveFileDialog)

            If newThread.IsAlive Then
            Else
                newThread.SetApartmentState(Threading.ApartmentState.STA)
                newThread.Start()
                newThread.Join()
            End If
            Return WinFormDialogSetting.FileName
        Catch ex As Exception
            Throw ex

        End Try

    End Function

    Public Shared Function WinForm_GetFolderBrowserPath() As String
        Try
            Dim newThread As New Threading.Thread(AddressOf WinForm_ShowFolderBrowserDialog)

            If newThread.IsAlive Then
            Else
                newThread.SetApartmentState(Threading.ApartmentState.STA)
                newThread.Start()
                newThread.Join()
            End If

            ' The folder browser stores its SelectedPath in FileName, so folder and file results
            ' share the same property.
            Return WinFormDialogSetting.FileName

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Sub WinForm_ShowSaveFileDialog()

        Dim myFileDialog As New SaveFileDialog
        Dim openProcess() As Process

        Try
            ' Finds client processes by name and uses the first one in this user's session as the
            ' owner window, so the dialog stays on top of the client.
            openProcess = Process.GetProcessesByName("SAP Business One")
            If openProcess.Length <> 0 Then
                ' If several client processes share this session, the dialog is shown over the
                ' first one only.
                For i As Integer = 0 To openProcess.Length - 1
                    If Process.GetCurrentProcess.SessionId = openProcess(i).SessionId Then
                        ' The client's main window handle is passed to ShowDialog as the dialog's
                        ' owner.
                        Dim currentWindow As New WindowWrapper(openProcess(i).MainWindowHandle())
                        myFileDialog.Title = WinFormDialogSetting.Title
                        myFileDialog.Filter = WinFormDialogSetting.Filter
                        ' The save dialog starts from the current FileName, which lets the caller
                        ' suggest a name.
                        myFileDialog.FileName = WinFormDialogSetting.FileName
                        If myFileDialog.ShowDialog(currentWindow) = DialogResult.OK Then

                            WinFormDialogSetting.FileName = myFileDialog.FileName
                        Else
                            WinFormDialogSetting.FileName = ""
                        End If
                        Exit For
                    End If
                Next
            Else
                ' This is caught just below and only shown through SBOApp.MessageBox. The caller
                ' gets an empty FileName.
                Throw New Exception("No SBO Instances Found.")
            End If

        Catch ex As Exception
            ' On any error FileName is cleared and the message is shown in the client rather than
            ' thrown, so the waiting caller simply gets "".
            WinFormDialogSetting.FileName = ""
            SBOApp.MessageBox(ex.Message)
        End Try
    End Sub

    Public Shared Sub WinForm_ShowOpenFileDialog()

        Dim myFileDialog As New OpenFileDialog
        Dim openProcess() As Process

        Try
            openProcess = Process.GetProcessesByName("SAP Business One")
            If openProcess.Length <> 0 Then
                For i As Integer = 0 To openProcess.Length - 1
                    If Process.GetCurrentProcess.SessionId = openProcess(i).SessionId Then
                        Dim currentWindow As New WindowWrapper(openProcess(i).MainWindowHandle())
                        myFileDialog.Title = WinFormDialogSetting.Title
                        myFileDialog.Filter = WinFormDialogSetting.Filter
                        If myFileDialog.ShowDialog(currentWindow) = DialogResult.OK Then
                            ' Unlike the save and folder variants, the Catch here does not clear
                            ' FileName. The callers above clear it before starting the thread.
                            WinFormDialogSetting.FileName = myFileDialog.FileName
                        Else
                            WinFormDialogSetting.FileName = ""
                        End If
                        Exit For
                    End If
                Next
            Else
                Throw New Exception("No SBO Instances Found.")
            End If

        Catch ex As Exception
            SBOApp.MessageBox(ex.Message)
        End Try
    End Sub

    Public Shared Sub WinForm_ShowFolderBrowserDialog()

        Dim myFileDialog As New FolderBrowserDialog
        Dim openProcess() As Process

        Try
            openProcess = Process.GetProcessesByName("SAP Business One")
            If openProcess.Length <> 0 Then
                For i As Integer = 0 To openProcess.Length - 1
                    If Process.GetCurrentProcess.SessionId = openProcess(i).SessionId Then
                        Dim currentWindow As New WindowWrapper(openProcess(i).MainWindowHandle())

                        If myFileDialog.ShowDialog(currentWindow) = DialogResult.OK Then
                            ' Cancelling leaves FileName as "", the same as for the file dialogs.
                            WinFormDialogSetting.FileName = myFileDialog.SelectedPath
                        Else
                            WinFormDialogSetting.FileName = ""
                        End If
                        Exit For
                    End If
                Next
            Else
                Throw New Exception("No SBO Instances Found.")
            End If

        Catch ex As Exception
            WinFormDialogSetting.FileName = ""
            SBOApp.MessageBox(ex.Message)
        End Try
    End Sub


End Class
End Namespace
