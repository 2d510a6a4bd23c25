/*
 * Lets a property grid show a property under the name given by PropertyDisplayNameAttribute.
 * PropertyDisplayConverter wraps each property descriptor of the value in
 * PropertyDisplayPropertyDescriptor. That wrapper passes every read, write and reset straight to
 * the wrapped descriptor and changes only DisplayName. The empty converter classes at the end
 * inherit this behaviour unchanged, and CellInfo names CellInfoConverter in its TypeConverter
 * attribute.
 */
using System;
using System.ComponentModel;

namespace JalvoRia.VBReport8.Design
{
    /// <summary>
    /// プロパティグリッドに表示するプロパティの名前
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class PropertyDisplayNameAttribute : Attribute
    {
        string name;

        public PropertyDisplayNameAttribute(string name)
        {
            this.name = name;
        }

        public string PropertyDisplayName
        {
            get { return name; }
        }
    }

    /// <summary>
    /// PropertyDisplayName の名前を DisplayName として見せるプロパティ
    /// </summary>
    public class PropertyDisplayPropertyDescriptor : PropertyDescriptor
    {
        PropertyDescriptor property;

        /// <summary>
        /// Passing the descriptor to the base constructor copies its name and attributes. Keeping a
        /// reference to it lets every member below delegate to it.
        /// </summary>
        public PropertyDisplayPropertyDescriptor(PropertyDescriptor property) : base(property)
        {
            this.property = property;
        }

        public override string DisplayName
        {
            get
            {
                // A property without the attribute keeps its own display name, so unmarked
                // properties still show as usual.
                PropertyDisplayNameAttribute attribute = (PropertyDisplayNameAttribute)property.Attributes[typeof(PropertyDisplayNameAttribute)];
                return attribute == null ? property.DisplayName : attribute.PropertyDisplayName;
            }
        }

        /// <summary>
        /// These members forward unchanged, so values are read and written on the real property of
        /// the component.
        /// </summary>
        public override Type ComponentType { get { return property.ComponentType; } }
        public override bool IsReadOnly { get { return property.IsReadOnly; } }
        public override Type PropertyType { get { return property.PropertyType; } }
        public override bool CanResetValue(object component) { return property.CanResetValue(component); }
        public override object GetValue(object component) { return property.GetValue(component); }
        public override void ResetValue(object component) { property.ResetValue(component); }
        public override void SetValue(object component, object value) { property.SetValue(component, value); }
        public override bool ShouldSerializeValue(object component) { return property.ShouldSerializeValue(component); }
    }

    /// <summary>
    /// 展開できるセル情報の部品 (子のプロパティを PropertyDisplayName の名前で見せます)
    /// </summary>
    public class PropertyDisplayConverter : ExpandableObjectConverter
    {
        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
        {
            PropertyDescriptorCollection result = new PropertyDescriptorCollection(new PropertyDescriptor[0]);
            // The true argument skips any custom type descriptor the value provides. The
            // attributes passed in by the grid still filter the list.
            foreach (PropertyDescriptor property in TypeDescriptor.GetProperties(value, attributes, true))
            {
                result.Add(new PropertyDisplayPropertyDescriptor(property));
            }
            return result;
        }
    }

    public class CellInfoConverter : PropertyDisplayConverter { }
    public class CellValueConverter : PropertyDisplayConverter { }
    public class RepeatInfoConverter : PropertyDisplayConverter { }
    public class FontInfoConverter : PropertyDisplayConverter { }
    public class PatternInfoConverter : PropertyDisplayConverter { }
    public class BorderInfoConverter : PropertyDisplayConverter { }
    public class BoxInfoConverter : PropertyDisplayConverter { }
}
