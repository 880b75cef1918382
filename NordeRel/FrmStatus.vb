' A progress window that, once shown, either updates the Revit project from the model or exports
' Revit data into a new model, chosen by mDoingImport. Callers must set mDoingImport,
' mUpdateEtabsModel, mElements and m_AutodeskModel before showing it. Load sets the title and
' disables OK, Shown runs the chosen transfer, and then OK is enabled. OK clears FormCancelled,
' while Cancel calls SetFormCancelled(True); both close the form.
Imports Autodesk.Revit.DB
Friend Class FrmStatus
  Inherits System.Windows.Forms.Form
  Friend mDoingImport As Boolean
  Friend mUpdateEtabsModel As Boolean
  Friend mElements As ICollection(Of ElementId)
  Friend m_AutodeskModel As modVer3.S_AutoDeskModel


#Region "Windows Form Designer generated code "
  Public Sub New()
    MyBase.New()
    ' Only the first instance becomes the default. That is either the one DefInstance is building
    ' or, otherwise, one whose type declares the assembly entry point. If that lookup throws, the
    ' Catch leaves the default unset.
    If m_vb6FormDefInstance Is Nothing Then
      If m_InitializingDefInstance Then
        m_vb6FormDefInstance = Me
      Else
        Try
          'For the start-up form, the first instance created is the default instance.
          If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
            m_vb6FormDefInstance = Me
          End If
        Catch
        End Try
      End If
    End If
    'This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub

#End Region
#Region "Upgrade Support"
  Private Shared m_vb6FormDefInstance As FrmStatus
  Private Shared m_InitializingDefInstance As Boolean
  Public Shared Property DefInstance() As FrmStatus
    Get
      ' A closed form is disposed, so a fresh one is built; the flag tells the constructor to
      ' claim the default slot.
      If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
        m_InitializingDefInstance = True
        m_vb6FormDefInstance = New FrmStatus
        m_InitializingDefInstance = False
      End If
      DefInstance = m_vb6FormDefInstance
    End Get
    Set(ByVal Value As FrmStatus)
      m_vb6FormDefInstance = Value
    End Set
  End Property


#End Region

  Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    FormCancelled = True
    Me.Close()
  End Sub

  Private Sub FrmStatus_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
    CenterForm(Me)
    Me.Refresh()
    lstActivity.Items.Clear()
    If (mDoingImport = False) Then
      Me.Text = "Exporting to Create New ETABS SAFE or SAP2000 Model"
    Else
      Me.Text = "Updating Existing Revit Project From ETABS SAFE or SAP2000"
    End If
    ' OK stays disabled until the Shown handler finishes the transfer.
    cmdOK.Enabled = False
  End Sub

  Private Sub FrmStatus_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
    If mDoingImport = True Then
      ' Runs on the UI thread, after the form first appears.
      UpDateDataToRevitApplication(m_AutodeskModel)
    Else
      FillDataFromRevitApplication(m_AutodeskModel, mElements, mUpdateEtabsModel)
    End If
    cmdOK.Enabled = True

  End Sub

  Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
    FormCancelled = False
    Me.Close()

  End Sub

  Private Sub cmdCancel_Click1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
    SetFormCancelled(True)
    Me.Close()
  End Sub
End Class
