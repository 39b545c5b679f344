/*
 * Lets a WinForms property grid edit a value in a modal regex-building dialog, in one of two modes
 * fixed by the two thin subclasses: a plain pattern string or a Grok regex configuration object.
 * EditValue opens the dialog and seeds it with the current value and any sample text saved from an
 * earlier edit. On OK it returns the edited value and saves the sample text. That sample text sits
 * in one static field, so editors of both modes share it. Exceptions go to the application handler
 * instead of escaping into the grid.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using static AlreLor.CommonServiceProviders;
using AlreLor.TextUtils;

namespace AlreLor.WinForms.RegExBuilder
{
    public class PropertyGridEditor_RegularExpressionStringBuilder : PropertyGridEditor_RegExBuilderDioalog
    {
        public PropertyGridEditor_RegularExpressionStringBuilder()
            : base(PropertyEditorType.RegularExpressionStringBuilder)
        {
        }
    }

    public class PropertyGridEditor_RegularExpressionConfigurationBuilder : PropertyGridEditor_RegExBuilderDioalog
    {
        public PropertyGridEditor_RegularExpressionConfigurationBuilder()
            : base(PropertyEditorType.RegularExpressionConfigurationBuilder)
        {
        }
    }

    public class PropertyGridEditor_RegExBuilderDioalog : UITypeEditor
    {
        public enum PropertyEditorType
        {
            RegularExpressionStringBuilder,
            RegularExpressionConfigurationBuilder
        }

        /// <summary>
        /// Stays null until the first OK, then keeps the last accepted sample text for the life of
        /// the process.
        /// </summary>
        private static string m_SampleTextCache = null;

        /// <summary>
        /// Set once by the constructor, so each editor instance works in a single mode.
        /// </summary>
        private PropertyEditorType m_PropertyEditorType;
        public PropertyGridEditor_RegExBuilderDioalog(PropertyEditorType type)
        {
            this.m_PropertyEditorType = type;
        }

        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            // Modal tells the grid to show an ellipsis button whose click calls EditValue.
            return UITypeEditorEditStyle.Modal;
        }


        // Displays the UI for value selection.
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            // Without the editor service no dialog is shown and the incoming value is returned as
            // is.
            if (provider.GetService(typeof(IWindowsFormsEditorService)) is IWindowsFormsEditorService svc)
            {
                try
                {
                    switch (this.m_PropertyEditorType)
                    {                        
                        case PropertyEditorType.RegularExpressionStringBuilder:
                            using (var f = new frmRegexBuilder())
                            {
                                // Options are disabled because this mode hands back only the
                                // pattern string.
                                f.EnableRegExOptions = false;
                                // A non-string value throws InvalidCastException here, which the
                                // catch below handles.
                                f.RegExPattern = (string)value;
                                // Checking for null keeps the dialog's own default text on first
                                // use.
                                if (m_SampleTextCache != null) f.InputBox.Text = m_SampleTextCache;
                                if (HelpersUI.ShowDialog(f, Form.ActiveForm) == DialogResult.OK)
                                {
                                    value = f.RegExPattern;
                                    // Sample text is saved only on OK, so a cancelled session
                                    // leaves the previous cache intact.
                                    m_SampleTextCache = f.InputBox.Text;
                                }
                            }
                            break;
                        case PropertyEditorType.RegularExpressionConfigurationBuilder:
                            using (var f = new frmRegexBuilder())
                            {
                                // A value of another type fails this cast and goes to the handler.
                                f.SetGrokConfiguration((GrokRegExConfiguration)value);
                                if(m_SampleTextCache != null) f.InputBox.Text = m_SampleTextCache;
                                if (HelpersUI.ShowDialog(f, Form.ActiveForm) == DialogResult.OK)
                                {
                                    value = f.GetGrokConfiguration();
                                    m_SampleTextCache = f.InputBox.Text;
                                }
                            }
                            break;
                        default:
                            throw new NotImplementedException("Property Common Dialog Helper: Not implemented ");
                    }                    
                }
                catch (Exception ex)
                {
                    // After handling, execution falls through and returns the current value.
                    ExceptionHandler.HandleAppException(ex);
                }
            }
            return value;
        }

        public override void PaintValue(PaintValueEventArgs e)
        {
            base.PaintValue(e);
        }

        public override bool GetPaintValueSupported(ITypeDescriptorContext context)
        {
            return base.GetPaintValueSupported(context);
        }
    }
}
