namespace Brivivo {
    using System.Xml;
    using System.Xml.Serialization;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
    public partial class POSRequest {
        
        private TrnIdent identField;
        
        private POSRequestPOSDefaultInfo pOSDefaultInfoField;
        
        private POSRequestPayment paymentField;
        
        private POSRequestAuth authField;

        public TrnIdent Ident {
            get {
                return this.identField;
            }
            set {
                this.identField = value;
            }
        }
        
        public POSRequestPOSDefaultInfo POSDefaultInfo {
            get {
                return this.pOSDefaultInfoField;
            }
            set {
                this.pOSDefaultInfoField = value;
            }
        }
        
        public POSRequestPayment Payment {
            get {
                return this.paymentField;
            }
            set {
                this.paymentField = value;
            }
        }
        
        public POSRequestAuth Auth {
            get {
                return this.authField;
            }
            set {
                this.authField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public partial class POSRequestPOSDefaultInfo {
        
        private string serverField;
        
        private long tableField;
        
        private bool tableFieldSpecified;
        
        private long checkField;
        
        private bool checkFieldSpecified;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string server {
            get {
                return this.serverField;
            }
            set {
                this.serverField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long table {
            get {
                return this.tableField;
            }
            set {
                this.tableField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long check {
            get {
                return this.checkField;
            }
            set {
                this.checkField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public partial class POSRequestPayment {
        
        private long pamtField;
        
        private long tamtField;
        
        private long cbackField;
        
        private long schrgField;
        
        private string cardTypeField;
        
        private string acctField;
        
        private string expField;
        
        private string track2Field;
        
        private byte edcField;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long pamt {
            get {
                return this.pamtField;
            }
            set {
                this.pamtField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long tamt {
            get {
                return this.tamtField;
            }
            set {
                this.tamtField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long cback {
            get {
                return this.cbackField;
            }
            set {
                this.cbackField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long schrg {
            get {
                return this.schrgField;
            }
            set {
                this.schrgField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string cardType {
            get {
                return this.cardTypeField;
            }
            set {
                this.cardTypeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string acct {
            get {
                return this.acctField;
            }
            set {
                this.acctField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string exp {
            get {
                return this.expField;
            }
            set {
                this.expField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string track2 {
            get {
                return this.track2Field;
            }
            set {
                this.track2Field = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public byte edc {
            get {
                return this.edcField;
            }
            set {
                this.edcField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="", IsNullable=false)]
    public partial class POSResponse {
        
        private TrnIdent identField;
        
        private POSResponsePOSDefaultInfo pOSDefaultInfoField;
        
        private POSResponseChecks checksField;
        
        private POSResponsePrintText[] printTextField;

        public TrnIdent Ident {
            get {
                return this.identField;
            }
            set {
                this.identField = value;
            }
        }
        
        public POSResponsePOSDefaultInfo POSDefaultInfo {
            get {
                return this.pOSDefaultInfoField;
            }
            set {
                this.pOSDefaultInfoField = value;
            }
        }
        
        public POSResponseChecks Checks {
            get {
                return this.checksField;
            }
            set {
                this.checksField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("PrintText")]
        public POSResponsePrintText[] PrintText {
            get {
                return this.printTextField;
            }
            set {
                this.printTextField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public partial class TrnIdent {
        
        private uint idField;
        
        private string termserialnoField;
        
        private string ttypeField;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public uint id {
            get {
                return this.idField;
            }
            set {
                this.idField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string termserialno {
            get {
                return this.termserialnoField;
            }
            set {
                this.termserialnoField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string ttype {
            get {
                return this.ttypeField;
            }
            set {
                this.ttypeField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public partial class POSResponsePOSDefaultInfo {
        
        private string serverField;
        
        private long tableField;
        
        private bool tableFieldSpecified;
        
        private long checkField;
        
        private bool checkFieldSpecified;
        
        private int resField;

        private bool resFieldSpecified;

        private string rtextField;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string server {
            get {
                return this.serverField;
            }
            set {
                this.serverField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long table {
            get {
                return this.tableField;
            }
            set {
                this.tableField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool tableSpecified {
            get {
                return this.tableFieldSpecified;
            }
            set {
                this.tableFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long check {
            get {
                return this.checkField;
            }
            set {
                this.checkField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool checkSpecified {
            get {
                return this.checkFieldSpecified;
            }
            set {
                this.checkFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int res {
            get {
                return this.resField;
            }
            set {
                this.resField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string rtext {
            get {
                return this.rtextField;
            }
            set {
                this.rtextField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public partial class POSResponseChecks {
        
        private POSResponseChecksCheck[] checkField;

        [System.Xml.Serialization.XmlElementAttribute("Check")]
        public POSResponseChecksCheck[] Check {
            get {
                return this.checkField;
            }
            set {
                this.checkField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.17929")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    public partial class POSResponseChecksCheck {
        
        private long tablenoField;
        
        private bool tablenoFieldSpecified;
        
        private string tablenameField;
        
        private string chknameField;
        
        private long chknoField;
        
        private bool chknoFieldSpecified;
        
        private long amtField;
        
        private bool amtFieldSpecified;
        
        private long taxField;
        
        private bool taxFieldSpecified;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long tableno {
            get {
                return this.tablenoField;
            }
            set {
                this.tablenoField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool tablenoSpecified {
            get {
                return this.tablenoFieldSpecified;
            }
            set {
                this.tablenoFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string tablename {
            get {
                return this.tablenameField;
            }
            set {
                this.tablenameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string chkname {
            get {
                return this.chknameField;
            }
            set {
                this.chknameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long chkno {
            get {
                return this.chknoField;
            }
            set {
                this.chknoField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool chknoSpecified {
            get {
                return this.chknoFieldSpecified;
            }
            set {
                this.chknoFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long amt {
            get {
                return this.amtField;
            }
            set {
                this.amtField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool amtSpecified {
            get {
                return this.amtFieldSpecified;
            }
            set {
                this.amtFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public long tax {
            get {
                return this.taxField;
            }
            set {
                this.taxField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool taxSpecified {
            get {
                return this.taxFieldSpecified;
            }
            set {
                this.taxFieldSpecified = value;
            }
        }
    }

    public static class MsgUtility {
            
        public static string Serialize<T>(T objMsg) {
            // return early if the source is null.
            if (objMsg == null) {
                return null;
            }

            XmlSerializer serializer = new XmlSerializer(objMsg.GetType());
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.OmitXmlDeclaration = true;
            
            using(var sw = new System.IO.StringWriter()) {
                using (var xw = XmlWriter.Create(sw, settings)) {
                    XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                    ns.Add("", "");
                    serializer.Serialize(xw, objMsg, ns);

                    return sw.ToString().Length.ToString("D5") + sw.ToString();
                }
            }
        }

        public static T DeSerialize<T>(string xmlText) {
            if (string.IsNullOrWhiteSpace(xmlText)) {
                return default(T);
            }

            using (System.IO.StringReader sr = new System.IO.StringReader(xmlText)) {
                System.Xml.Serialization.XmlSerializer ser = new System.Xml.Serialization.XmlSerializer(typeof(T));
                return (T)ser.Deserialize(sr);
            }
        }
    }
}
