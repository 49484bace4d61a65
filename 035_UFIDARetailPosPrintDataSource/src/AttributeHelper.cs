/*
 * Switches the property-grid flags of one named property of an object at run time. It asks
 * TypeDescriptor for the property's attributes, then uses reflection to write the private flag
 * field inside the BrowsableAttribute or ReadOnlyAttribute instance found there.
 */
using System;
using System.Reflection;

namespace  UFIDA.Retail.PosPrint.DataSource
{
    public class AttributeHelper
    {
        public static void SetPropertyVisibility(object obj, string propertyName, bool visible)
        {
            Type typeDescriptor = typeof(System.ComponentModel.BrowsableAttribute);
            System.ComponentModel.PropertyDescriptorCollection propertyColl = System.ComponentModel.TypeDescriptor.GetProperties(obj);
            // PropertyDescriptorCollection returns null for an unknown name, so a propertyName
            // that obj does not have throws a NullReferenceException here.
            System.ComponentModel.AttributeCollection attributeCollection = propertyColl[propertyName].Attributes;
            // Targets the non-public instance field browsable, which holds the value that
            // BrowsableAttribute reports.
            FieldInfo fieldToChange = typeDescriptor.GetField("browsable", BindingFlags.NonPublic | BindingFlags.Instance);
            fieldToChange.SetValue(attributeCollection[typeDescriptor], visible);
        }
        public static void SetPropertyReadOnly(object obj, string propertyName, bool readOnly)
        {
            Type typeDescriptor = typeof(System.ComponentModel.ReadOnlyAttribute);
            System.ComponentModel.PropertyDescriptorCollection propertyColl = System.ComponentModel.TypeDescriptor.GetProperties(obj);
            System.ComponentModel.AttributeCollection attributeCollection = propertyColl[propertyName].Attributes;
            // Targets the private instance field isReadOnly of ReadOnlyAttribute, which holds the
            // value the attribute reports.
            FieldInfo fieldToChange = typeDescriptor.GetField("isReadOnly", BindingFlags.CreateInstance | BindingFlags.NonPublic | BindingFlags.Instance);
            fieldToChange.SetValue(attributeCollection[typeDescriptor], readOnly);
        }
    }
}
