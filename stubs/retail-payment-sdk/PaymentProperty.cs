// Stand-in for the retail payment SDK's property carrier (namespace Microsoft.Dynamics.Retail.PaymentSDK), as plug-in
// 042 (DalveMex) and its host example use it: a named value (text, amount, date or a nested list) in a namespace, the
// metadata a host shows for a merchant-account setting, and the lookups by namespace and name.
using System;
using System.Collections;

namespace Microsoft.Dynamics.Retail.PaymentSDK
{
    public class PaymentProperty
    {
        private readonly object value;

        public PaymentProperty(string @namespace, string name, string value) : this(@namespace, name, (object)value) { }
        public PaymentProperty(string @namespace, string name, decimal value) : this(@namespace, name, (object)value) { }
        public PaymentProperty(string @namespace, string name, DateTime value) : this(@namespace, name, (object)value) { }
        public PaymentProperty(string @namespace, string name, PaymentProperty[] value) : this(@namespace, name, (object)value) { }

        private PaymentProperty(string @namespace, string name, object value)
        {
            Namespace = @namespace;
            Name = name;
            this.value = value;
        }

        public string Namespace { get; private set; }
        public string Name { get; private set; }

        /// <summary>The text value; null when the property holds something else.</summary>
        public string StringValue { get { return value as string; } }

        /// <summary>The nested properties; null when the property holds something else.</summary>
        public PaymentProperty[] PropertyList { get { return value as PaymentProperty[]; } }

        public string DisplayName { get; private set; }
        public string Description { get; private set; }
        public bool IsPassword { get; private set; }
        public bool IsReadOnly { get; private set; }
        public int SequenceNumber { get; private set; }

        /// <summary>How a host shows the property as a merchant-account setting, in sequence order.</summary>
        public void SetMetadata(string displayName, string description, bool isPassword, bool isReadOnly, int sequenceNumber)
        {
            DisplayName = displayName;
            Description = description;
            IsPassword = isPassword;
            IsReadOnly = isReadOnly;
            SequenceNumber = sequenceNumber;
        }

        /// <summary>
        /// Groups the properties by namespace, then by name (a Hashtable of Hashtables); a name given twice in a
        /// namespace keeps the last. Null gives an empty table.
        /// </summary>
        public static Hashtable ConvertToHashtable(PaymentProperty[] properties)
        {
            Hashtable table = new Hashtable();
            if (properties == null) return table;
            foreach (PaymentProperty property in properties)
            {
                if (property == null) continue;
                Hashtable names = table[property.Namespace] as Hashtable;
                if (names == null)
                {
                    names = new Hashtable();
                    table[property.Namespace] = names;
                }
                names[property.Name] = property;
            }
            return table;
        }

        /// <summary>True when the table holds the property and it is an amount; otherwise value is 0.</summary>
        public static bool GetPropertyValue(Hashtable table, string @namespace, string name, out decimal value)
        {
            PaymentProperty property = Find(table, @namespace, name);
            if (property != null && property.value is decimal)
            {
                value = (decimal)property.value;
                return true;
            }
            value = 0;
            return false;
        }

        /// <summary>True when the table holds the property and it is text; otherwise value is null.</summary>
        public static bool GetPropertyValue(Hashtable table, string @namespace, string name, out string value)
        {
            PaymentProperty property = Find(table, @namespace, name);
            value = property == null ? null : property.StringValue;
            return value != null;
        }

        private static PaymentProperty Find(Hashtable table, string @namespace, string name)
        {
            Hashtable names = table == null ? null : table[@namespace] as Hashtable;
            return names == null ? null : names[name] as PaymentProperty;
        }
    }
}
