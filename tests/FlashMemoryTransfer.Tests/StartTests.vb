<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>R0 and S0: each program's window opens with every control showing its caption.</summary>
Public Class StartTests

    <Theory>
    <InlineData(GetType(FlashMemoryReceiver.FrmMain), "Flash Memory Transfer - Receiver", 13)>
    <InlineData(GetType(FlashMemorySender.FrmMain), "Flash Memory Transfer - Sender", 17)>
    Public Sub WindowOpensWithReadableCaptions(formType As Type, title As String, controlCount As Integer)
        Dim form As Form = CType(Activator.CreateInstance(formType), Form)
        form.Show()
        Application.DoEvents()
        Try
            Assert.Equal(title, form.Text)
            Assert.Equal(controlCount, form.Controls.Count)
            For Each control As Control In form.Controls
                Assert.True(control.Visible, control.Name)
                ' Mono draws no caption on a button shorter than about 22 px.
                If TypeOf control Is Button Then Assert.True(control.Height >= 30, control.Name & " is " & control.Height & " px high")
            Next
        Finally
            form.Close()
        End Try
    End Sub
End Class
