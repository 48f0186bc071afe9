Partial Class WebForm1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each field is Protected and named like a control ID, so the page class that ASP.NET builds
    ''' from the markup, which inherits from this class, binds the matching control to it. Renaming
    ''' a field without its ID breaks that binding and leaves the field Nothing. A PlaceHolder
    ''' renders no markup of its own, only the child controls it holds.
    ''' </summary>
    Protected WithEvents PlaceHolder1 As System.Web.UI.WebControls.PlaceHolder
    ''' <summary>
    ''' Labels raise no postback events, so WithEvents on them only allows Handles clauses for
    ''' lifecycle events such as Load or PreRender.
    ''' </summary>
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Buttons are declared WithEvents so that handler methods can bind to their Click events
    ''' through Handles clauses. Removing the modifier stops any such handler from compiling.
    ''' </summary>
    Protected WithEvents btnSQLMode As System.Web.UI.WebControls.Button
    Protected WithEvents btnTableMode As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' When a postback event is raised, a dropdown's selection already holds the user's choice,
    ''' because posted values are loaded first.
    ''' </summary>
    Protected WithEvents drpLinkTables As System.Web.UI.WebControls.DropDownList
    Protected WithEvents drpLinkFields As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblBaseTable As System.Web.UI.WebControls.Label
    Protected WithEvents lblLinkTables As System.Web.UI.WebControls.Label
    Protected WithEvents btnLink As System.Web.UI.WebControls.Button
    Protected WithEvents btnExecute As System.Web.UI.WebControls.Button
    Protected WithEvents drpBaseFields As System.Web.UI.WebControls.DropDownList
    Protected WithEvents drpBaseTables As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblLinkedField As System.Web.UI.WebControls.Label
    Protected WithEvents lblBaseFields As System.Web.UI.WebControls.Label
    Protected WithEvents lblLinkFields As System.Web.UI.WebControls.Label
    Protected WithEvents lblSelectedFields2 As System.Web.UI.WebControls.Label
    Protected WithEvents btnAddField As System.Web.UI.WebControls.Button
    Protected WithEvents btnRemoveField2 As System.Web.UI.WebControls.Button
    Protected WithEvents btnExecuteSQL As System.Web.UI.WebControls.Button
    Protected WithEvents btnAddAllFields As System.Web.UI.WebControls.Button
    Protected WithEvents btnRemoveAllFields As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel2 As System.Web.UI.WebControls.Button
    Protected WithEvents btnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents lblPKName As System.Web.UI.WebControls.Label
    Protected WithEvents btnChangeDB As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Handlers for button clicks read these text boxes after posted data has been applied, so they
    ''' see what the user typed.
    ''' </summary>
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblPassword As System.Web.UI.WebControls.Label
    Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents txtDatabase As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblDatabase As System.Web.UI.WebControls.Label
    Protected WithEvents txtServerName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblServerName As System.Web.UI.WebControls.Label
    Protected WithEvents drpANDOD As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnCriteria As System.Web.UI.WebControls.Button
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents btnChangePageSize As System.Web.UI.WebControls.Button
    Protected WithEvents btnCopy As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' A HyperLink navigates in the browser without posting back, so clicking it runs no server
    ''' code on this page.
    ''' </summary>
    Protected WithEvents hplHelp2 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hplHelp1 As System.Web.UI.WebControls.HyperLink

    ''' <summary>
    ''' Init runs on every request, postbacks included, before view state and posted form values are
    ''' loaded into the controls. Work done here therefore sees the controls' markup defaults, not
    ''' what the user last entered. Anything event handlers depend on must already be in place by
    ''' the end of this step.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        InitializeComponent()
    End Sub

End Class
