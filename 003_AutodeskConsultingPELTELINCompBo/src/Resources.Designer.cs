namespace Autodesk.Consulting.PELTELIN.CompBooksManager {
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Autodesk.Consulting.PELTELIN.CompBooksManager.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static System.Drawing.Bitmap alignment {
            get {
                object obj = ResourceManager.GetObject("alignment", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }

        internal static string Application_AlignmentId_XDATA_Key_Text {
            get {
                return ResourceManager.GetString("Application_AlignmentId_XDATA_Key_Text", resourceCulture);
            }
        }
        
        internal static string Application_Error_MessageBoxTitle_Text {
            get {
                return ResourceManager.GetString("Application_Error_MessageBoxTitle_Text", resourceCulture);
            }
        }
        
        internal static string Application_HatchHandle_XDATA_Key_Text {
            get {
                return ResourceManager.GetString("Application_HatchHandle_XDATA_Key_Text", resourceCulture);
            }
        }

        internal static string Application_InstallRootNotFound_ErrorMessage_Text {
            get {
                return ResourceManager.GetString("Application_InstallRootNotFound_ErrorMessage_Text", resourceCulture);
            }
        }
        
        internal static string Application_ItemId_XDATA_Key_Text {
            get {
                return ResourceManager.GetString("Application_ItemId_XDATA_Key_Text", resourceCulture);
            }
        }

        internal static string Application_NoHatches_Selected {
            get {
                return ResourceManager.GetString("Application_NoHatches_Selected", resourceCulture);
            }
        }
        
        internal static string Application_Prompt_Select_Object {
            get {
                return ResourceManager.GetString("Application_Prompt_Select_Object", resourceCulture);
            }
        }
        
        internal static string Application_Prompt_Select_Object_ToLabel {
            get {
                return ResourceManager.GetString("Application_Prompt_Select_Object_ToLabel", resourceCulture);
            }
        }
        
        internal static string Application_XDATA_ApplicationName_Text {
            get {
                return ResourceManager.GetString("Application_XDATA_ApplicationName_Text", resourceCulture);
            }
        }
        
        internal static string CompBooks_FileDoesNotExist_MessageText {
            get {
                return ResourceManager.GetString("CompBooks_FileDoesNotExist_MessageText", resourceCulture);
            }
        }
        
        internal static string CompBooks_TargetFolderMissing_MessageText {
            get {
                return ResourceManager.GetString("CompBooks_TargetFolderMissing_MessageText", resourceCulture);
            }
        }
        
        internal static string CompBooksReport_ConfirmReplace_MessageBoxTitle_Text {
            get {
                return ResourceManager.GetString("CompBooksReport_ConfirmReplace_MessageBoxTitle_Text", resourceCulture);
            }
        }
        
        internal static string CompBooksReport_FilesExist_Message_Text {
            get {
                return ResourceManager.GetString("CompBooksReport_FilesExist_Message_Text", resourceCulture);
            }
        }
        
        internal static string CompBooksReport_FilesGenerated_Message_Text {
            get {
                return ResourceManager.GetString("CompBooksReport_FilesGenerated_Message_Text", resourceCulture);
            }
        }
        
        internal static string CompBooksReport_NoFilesGenerated_Message_Text {
            get {
                return ResourceManager.GetString("CompBooksReport_NoFilesGenerated_Message_Text", resourceCulture);
            }
        }
        
        internal static string CompBooksReport_ReportsComplete_MessageBoxTitle_Text {
            get {
                return ResourceManager.GetString("CompBooksReport_ReportsComplete_MessageBoxTitle_Text", resourceCulture);
            }
        }
        
        internal static string CompBooksReport_TemplateFileError_Message_Text {
            get {
                return ResourceManager.GetString("CompBooksReport_TemplateFileError_Message_Text", resourceCulture);
            }
        }
        
        internal static string General_Cancel_Button_Text {
            get {
                return ResourceManager.GetString("General_Cancel_Button_Text", resourceCulture);
            }
        }
        
        internal static string General_OK_Button_Text {
            get {
                return ResourceManager.GetString("General_OK_Button_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_Alignment_Label_Text {
            get {
                return ResourceManager.GetString("LinearBackupReport_Alignment_Label_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_DatabaseFilename_Label_Text {
            get {
                return ResourceManager.GetString("LinearBackupReport_DatabaseFilename_Label_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_InvalidReferencedAlignments_Exception_Text {
            get {
                return ResourceManager.GetString("LinearBackupReport_InvalidReferencedAlignments_Exception_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_LinearBackupReport_Form_Text {
            get {
                return ResourceManager.GetString("LinearBackupReport_LinearBackupReport_Form_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_ReportCancelled_Prompt_Text {
            get {
                return ResourceManager.GetString("LinearBackupReport_ReportCancelled_Prompt_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_ReportCompleted_Prompt_Text {
            get {
                return ResourceManager.GetString("LinearBackupReport_ReportCompleted_Prompt_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_SaveReport_SaveFileDialog_Text {
            get {
                return ResourceManager.GetString("LinearBackupReport_SaveReport_SaveFileDialog_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_Select_Databse_OpenFileDialog_Title {
            get {
                return ResourceManager.GetString("LinearBackupReport_Select_Databse_OpenFileDialog_Title", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_SelectFilter_OpenFileDialog_Filter {
            get {
                return ResourceManager.GetString("LinearBackupReport_SelectFilter_OpenFileDialog_Filter", resourceCulture);
            }
        }
        
        internal static string LinearBackupReport_SelectFilter_SaveFileDialog_Filter {
            get {
                return ResourceManager.GetString("LinearBackupReport_SelectFilter_SaveFileDialog_Filter", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_AddAreaLabelCheckBox_CheckBox_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_AddAreaLabelCheckBox_CheckBox_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_AddAreaLabels_Form_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_AddAreaLabels_Form_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_AddNLabels_AcadPrompt_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_AddNLabels_AcadPrompt_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_AlignmentName_Label_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_AlignmentName_Label_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_AutoSelect_RadioButton_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_AutoSelect_RadioButton_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_FoundNHatchesWithLabels_AcadPrompt_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_FoundNHatchesWithLabels_AcadPrompt_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_LabelText_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_LabelText_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_LayerName_Label_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_LayerName_Label_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_NoAlignmentsFound_ErrorMessage_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_NoAlignmentsFound_ErrorMessage_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_PromptForSelection_RadioButton_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_PromptForSelection_RadioButton_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_SelectionMethod_GroupBox_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_SelectionMethod_GroupBox_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_TextAlignment_Label_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_TextAlignment_Label_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_TextHeight_Label_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_TextHeight_Label_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_TextHeight_Prompt_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_TextHeight_Prompt_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_TextHeight_Tooltip_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_TextHeight_Tooltip_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_TextRoation_Tooltip_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_TextRoation_Tooltip_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_TextRotation_Label_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_TextRotation_Label_Text", resourceCulture);
            }
        }
        
        internal static string LinearBackupReportAddLabels_TextStyle_Label_Text {
            get {
                return ResourceManager.GetString("LinearBackupReportAddLabels_TextStyle_Label_Text", resourceCulture);
            }
        }
        
        internal static System.Drawing.Bitmap select {
            get {
                object obj = ResourceManager.GetObject("select", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
    }
}
