Option Strict On
Option Explicit On

Namespace My

    'NOTE: このファイルは自動生成されます。直接変更しないでください。変更するには、
    ' プロジェクト デザイナーを使用します (プロジェクトのプロパティを開くか、ソリューション エクスプローラーで My Project ノードを
    ' ダブルクリックします)。[アプリケーション] タブで変更を行います。
    '
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ExcelVBASearchKeywords.frmExcelVBASearchKeywords
        End Sub

        '自動保存等の対象フォーム（各フォームの Load で設定）
        Friend TargetForm As Global.System.Windows.Forms.Form
    End Class
End Namespace
