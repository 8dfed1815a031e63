Imports System.Windows.Forms
Imports MasterKeyver2_2021

Public Class PaneTests
    <Fact>
    Public Sub Experiment()
        Dim caught As Exception = Nothing
        AddHandler Application.ThreadException, Sub(s, e) caught = e.Exception
        SharedVars.WPFWidth = 400 : SharedVars.WPFHeight = 700
        Dim f As New frm_mewMainUI
        f.TopLevel = False
        f.FormBorderStyle = FormBorderStyle.None
        Dim host As New Form With {.Width = 420, .Height = 740}
        host.Controls.Add(f)
        host.Show()
        Try
            f.Show()
        Catch ex As Exception
            Console.WriteLine("SHOW: " & ex.GetType.FullName & " " & ex.Message)
        End Try
        Console.WriteLine("caught " & If(caught Is Nothing, "none", caught.GetType.Name))
        f.CreateControl()
        Console.WriteLine("visible " & f.Visible & " created " & f.IsHandleCreated & " tree " & f.AdvTree_KNTree.IsHandleCreated & " size " & f.Size.ToString)
        Dim b = DirectCast(f.SuperTabControl1.Controls.Find("SuperTabItem2", True)(0), Button)
        Console.WriteLine("tab btn visible " & b.Visible & " " & b.CanSelect)
        b.PerformClick()
        Console.WriteLine("selected " & f.SuperTabControl1.SelectedTab.Name & " nodes " & f.AdvTree_KNTree.Nodes.Count)
    End Sub
End Class
