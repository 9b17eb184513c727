Namespace My.Resources

    ' Menu art (blank placeholders) and report texts ("[Name]") the main window's pieces use.
    Partial Friend Module Resources
        Friend ReadOnly Property About_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Archive_24x24 As Image = New Bitmap(24, 24)
        Friend ReadOnly Property CardRecord_Passive_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property CardRecord_Properties_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Close_DB_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property CreateID_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Exit_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Folder_Closed_Add_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Help_DB_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Help_Forum_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Help_Poster_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Help_Training_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Help_Web_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Help_Welcome_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property IDCardFile_Properties_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property ImportFP_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property ImportPhoto_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property New_CardRecord_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Open_DB_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Preview_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Print_C_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Sample_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Settings_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property Update_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property console_16x16 As Image = New Bitmap(16, 16)
        Friend ReadOnly Property msg_report_ImportFailed_errtext As String = "[msg_report_ImportFailed_errtext]"
        Friend ReadOnly Property msg_report_ImportFailed_errtitle As String = "[msg_report_ImportFailed_errtitle]"
        Friend ReadOnly Property msg_report_batch_main_caption As String = "[msg_report_batch_main_caption]"
        Friend ReadOnly Property msg_report_batch_sub_caption As String = "[msg_report_batch_sub_caption]"
        Friend ReadOnly Property msg_report_no_card_title As String = "[msg_report_no_card_title]"
        Friend ReadOnly Property msg_report_no_card_to_select As String = "[msg_report_no_card_to_select]"
        Friend ReadOnly Property remove_16x16 As Image = New Bitmap(16, 16)
    End Module

End Namespace
