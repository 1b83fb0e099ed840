''' <summary>
''' Window that sets Kernal.Jing and runs Kernal.Install during construction.
''' </summary>
Public Class Silence

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()
        Kernal.Jing = True
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Kernal.Install(Nothing, Nothing, Nothing)
    End Sub
End Class
