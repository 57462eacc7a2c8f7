namespace Brivivo {
    using System.Xml.Serialization;

    /// <summary>The authorisation of a payment posted to the POS (auth attribute: the approval code).</summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public partial class POSRequestAuth {

        private string authField;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string auth {
            get {
                return this.authField;
            }
            set {
                this.authField = value;
            }
        }
    }

    /// <summary>One line of text that the POS asks the terminal to print.</summary>
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public partial class POSResponsePrintText {

        private string valueField;

        [System.Xml.Serialization.XmlTextAttribute()]
        public string Value {
            get {
                return this.valueField;
            }
            set {
                this.valueField = value;
            }
        }
    }
}
