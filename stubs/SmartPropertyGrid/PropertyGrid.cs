// Stand-in for VisualHint.SmartPropertyGrid (VisualHint's property grid control), which no registry serves.
// Properties appended by id are shown in a WinForms PropertyGrid through a type descriptor: each property gets
// its own PropertyDescriptor bound to its target object, so that converters and editors see that object as
// ITypeDescriptorContext.Instance. Only the members this program calls are here.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;

namespace VisualHint.SmartPropertyGrid
{
    public class PropertyFeel
    {
        internal PropertyFeel(string name) { Name = name; }
        internal string Name { get; private set; }
    }

    public class PropertyLook
    {
    }

    public class PropertyMaskedEditLook : PropertyLook
    {
        public PropertyMaskedEditLook(string mask, char promptChar) { Mask = mask; PromptChar = promptChar; }
        internal string Mask { get; private set; }
        internal char PromptChar { get; private set; }
    }

    public class PropertyValidatorBase
    {
        /// <summary>Text of the last refusal.</summary>
        public static string Message { get; set; }

        public virtual bool Check(object value, bool modify)
        {
            return true;
        }
    }

    public class PropertyValidatorMinMax : PropertyValidatorBase
    {
        public PropertyValidatorMinMax(IComparable min, IComparable max) { Min = min; Max = max; }
        public IComparable Min { get; set; }
        public IComparable Max { get; set; }
        public PropertyEnumerator Enumerator { get; set; }

        public override bool Check(object value, bool modify)
        {
            IComparable v = value as IComparable;
            if (v == null) return true;
            return v.CompareTo(Min) >= 0 && v.CompareTo(Max) <= 0;
        }
    }

    public class PropertyValue
    {
        internal readonly Property Owner;
        private PropertyValidatorBase _validator;

        internal PropertyValue(Property owner, object target, string propertyName)
        {
            Owner = owner;
            TargetInstance = target;
            if (target != null)
                Descriptor = TypeDescriptor.GetProperties(target)[propertyName];
        }

        /// <summary>A managed value: the grid holds it itself.</summary>
        internal PropertyValue(Property owner, Type valueType, object value)
        {
            Owner = owner;
            _valueType = valueType;
            _managedValue = value;
        }

        private readonly Type _valueType;
        private object _managedValue;

        internal PropertyDescriptor Descriptor { get; private set; }
        internal Type ValueType { get { return Descriptor != null ? Descriptor.PropertyType : _valueType; } }
        public object TargetInstance { get; private set; }
        public ImageList ImageList { get; set; }
        public Size ImageSize { get; set; }
        public bool ReadOnly { get; set; }

        public PropertyValidatorBase Validator
        {
            get { return _validator; }
            set
            {
                _validator = value;
                PropertyValidatorMinMax minMax = value as PropertyValidatorMinMax;
                if (minMax != null && minMax.Enumerator == null)
                    minMax.Enumerator = Owner.Enumerator;
            }
        }

        /// <summary>The value as text.</summary>
        public string DisplayStringWithoutLook
        {
            get
            {
                object value = GetValue();
                if (value == null)
                    return string.Empty;
                return ValueType == null ? value.ToString() : TypeDescriptor.GetConverter(ValueType).ConvertToString(value);
            }
        }

        internal object GetValue()
        {
            if (Descriptor == null)
                return _managedValue;
            return Descriptor.GetValue(TargetInstance);
        }

        /// <summary>Sets the value as it is, without validation (as a program does).</summary>
        public void SetValue(object value)
        {
            if (Descriptor != null)
                Descriptor.SetValue(TargetInstance, ConvertToPropertyType(value));
            else if (_valueType != null)
                _managedValue = ConvertToPropertyType(value);
        }

        internal object ConvertToPropertyType(object value)
        {
            if (value == null || ValueType == null || ValueType.IsInstanceOfType(value))
                return value;
            return Convert.ChangeType(value, ValueType);
        }
    }

    public class Property
    {
        private Font _font;

        internal Property(PropertyGrid grid, int id, string displayName, object target, string propertyName, string comment, Property parent)
        {
            Grid = grid;
            Id = id;
            DisplayName = displayName;
            Comment = comment;
            Parent = parent;
            Children = new List<Property>();
            Value = target == null ? null : new PropertyValue(this, target, propertyName);
            Enabled = true;
            Visible = true;
        }

        internal PropertyGrid Grid { get; private set; }
        internal Property Parent { get; private set; }
        internal List<Property> Children { get; private set; }
        internal PropertyEnumerator Enumerator { get; set; }
        internal bool Enabled { get; set; }
        internal bool Visible { get; set; }

        public int Id { get; private set; }
        public string DisplayName { get; set; }
        public string Comment { get; set; }
        public object Tag { get; set; }
        /// <summary>Index of the property's image (the WinForms grid shows none; kept only).</summary>
        public int ImageIndex { get; set; }
        public PropertyValue Value { get; internal set; }
        public PropertyFeel Feel { get; set; }
        public PropertyLook Look { get; set; }

        public Font Font
        {
            get { return _font ?? Grid.Font; }
            set { _font = value; }
        }
    }

    public class PropertyEnumerator
    {
        internal PropertyEnumerator(Property property) { Property = property; property.Enumerator = this; }
        public Property Property { get; private set; }
    }

    public class PropertyChangedEventArgs : EventArgs
    {
        public PropertyChangedEventArgs(PropertyEnumerator propEnum) { PropertyEnum = propEnum; }
        public PropertyEnumerator PropertyEnum { get; private set; }
    }

    public class PropertyButtonClickedEventArgs : EventArgs
    {
        public PropertyButtonClickedEventArgs(PropertyEnumerator propEnum) { PropertyEnum = propEnum; }
        public PropertyEnumerator PropertyEnum { get; private set; }
    }

    public class DisplayedValuesNeededEventArgs : EventArgs
    {
        public DisplayedValuesNeededEventArgs(PropertyEnumerator propEnum) { PropertyEnum = propEnum; }
        public PropertyEnumerator PropertyEnum { get; private set; }
        public string[] DisplayedValues { get; set; }
    }

    /// <summary>The grid: a WinForms PropertyGrid showing the appended properties.</summary>
    public class PropertyGrid : UserControl
    {
        public delegate void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs e);

        public event PropertyChangedEventHandler PropertyChanged;

        internal readonly System.Windows.Forms.PropertyGrid View;
        private readonly List<Property> _roots = new List<Property>();
        private readonly Dictionary<int, Property> _byId = new Dictionary<int, Property>();
        private readonly Dictionary<string, PropertyFeel> _feels = new Dictionary<string, PropertyFeel>();
        private PropertyEnumerator _firstDisplayed;

        public PropertyGrid()
        {
            View = new System.Windows.Forms.PropertyGrid();
            View.Dock = DockStyle.Fill;
            View.ToolbarVisible = false;
            View.PropertySort = PropertySort.Categorized;
            Controls.Add(View);
        }

        public bool CommentsVisibility
        {
            get { return View.HelpVisible; }
            set { View.HelpVisible = value; }
        }

        public PropertyEnumerator FirstDisplayedProperty
        {
            get { return _firstDisplayed; }
            set { _firstDisplayed = value; }
        }

        public PropertyFeel GetRegisteredFeel(string name)
        {
            PropertyFeel feel;
            if (!_feels.TryGetValue(name, out feel))
            {
                feel = new PropertyFeel(name);
                _feels.Add(name, feel);
            }
            return feel;
        }

        public PropertyEnumerator AppendRootCategory(int id, string name)
        {
            Property p = new Property(this, id, name, null, null, null, null);
            _roots.Add(p);
            return Register(p).Enumerator;
        }

        public PropertyEnumerator AppendSubCategory(PropertyEnumerator parent, int id, string name)
        {
            Property p = new Property(this, id, name, null, null, null, parent.Property);
            parent.Property.Children.Add(p);
            return Register(p).Enumerator;
        }

        public PropertyEnumerator AppendProperty(PropertyEnumerator parent, int id, string name, object target, string propertyName, string comment)
        {
            Property p = new Property(this, id, name, target, propertyName, comment, parent.Property);
            parent.Property.Children.Add(p);
            return Register(p).Enumerator;
        }

        public PropertyEnumerator AppendManagedProperty(PropertyEnumerator parent, int id, string name, Type valueType, object value, string comment, params Attribute[] attributes)
        {
            Property p = new Property(this, id, name, null, null, comment, parent.Property);
            p.Value = new PropertyValue(p, valueType, value);
            foreach (Attribute attribute in attributes)
            {
                ReadOnlyAttribute readOnly = attribute as ReadOnlyAttribute;
                if (readOnly != null)
                    p.Value.ReadOnly = readOnly.IsReadOnly;
            }
            parent.Property.Children.Add(p);
            return Register(p).Enumerator;
        }

        private Property Register(Property p)
        {
            new PropertyEnumerator(p);
            _byId[p.Id] = p;
            RefreshView();
            return p;
        }

        public PropertyEnumerator FindProperty(int id)
        {
            Property p;
            return _byId.TryGetValue(id, out p) ? p.Enumerator : null;
        }

        public void EnableProperty(PropertyEnumerator propEnum, bool enable)
        {
            propEnum.Property.Enabled = enable;
            RefreshView();
        }

        public void ShowProperty(PropertyEnumerator propEnum, bool show)
        {
            propEnum.Property.Visible = show;
            RefreshView();
        }

        public void SelectAndFocusProperty(PropertyEnumerator propEnum, bool focus)
        {
            if (propEnum == null)
                return;
            GridItem item = FindGridItem(propEnum.Property);
            if (item != null)
                View.SelectedGridItem = item;
            if (focus)
                View.Focus();
        }

        public void Clear()
        {
            _roots.Clear();
            _byId.Clear();
            _firstDisplayed = null;
            View.SelectedObject = null;
        }

        private GridItem FindGridItem(Property p)
        {
            GridItem root = View.SelectedGridItem;
            if (root == null)
                return null;
            while (root.Parent != null)
                root = root.Parent;
            return FindGridItem(root, p);
        }

        private static GridItem FindGridItem(GridItem item, Property p)
        {
            GridPropertyDescriptor d = item.PropertyDescriptor as GridPropertyDescriptor;
            if (d != null && d.Property == p)
                return item;
            foreach (GridItem child in item.GridItems)
            {
                GridItem found = FindGridItem(child, p);
                if (found != null)
                    return found;
            }
            return null;
        }

        private bool _updating;
        private bool _refreshPending;

        /// <summary>Holds back the showing of the properties until EndUpdate</summary>
        public void BeginUpdate()
        {
            _updating = true;
        }

        public void EndUpdate()
        {
            _updating = false;
            if (_refreshPending)
                RefreshView();
        }

        /// <summary>Shows the properties again; a call made while the grid is being filled is done afterwards</summary>
        internal void RefreshView()
        {
            if (_updating)
            {
                _refreshPending = true;
                return;
            }
            _updating = true;
            try
            {
                do
                {
                    _refreshPending = false;
                    View.SelectedObject = _roots.Count == 0 ? null : new GridObject(this, _roots);
                }
                while (_refreshPending);
            }
            finally
            {
                _updating = false;
            }
        }

        /// <summary>Validates, sets and reports a value coming from the grid; a refused value is not set.</summary>
        internal bool CommitValue(Property p, object value)
        {
            PropertyValidatorBase validator = p.Value.Validator;
            if (validator != null && !validator.Check(value, false))
                return false;
            p.Value.SetValue(value);
            OnPropertyChanged(new PropertyChangedEventArgs(p.Enumerator));
            return true;
        }

        internal void ButtonClicked(Property p)
        {
            OnPropertyButtonClicked(new PropertyButtonClickedEventArgs(p.Enumerator));
        }

        internal string[] DisplayedValues(Property p)
        {
            DisplayedValuesNeededEventArgs e = new DisplayedValuesNeededEventArgs(p.Enumerator);
            OnDisplayedValuesNeeded(e);
            return e.DisplayedValues;
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, e);
        }

        /// <summary>
        /// An empty body: a button click reaches only a subclass that overrides this, and no
        /// PropertyButtonClicked event is raised, whereas SmartPropertyGrid's own method raises the
        /// grid's PropertyButtonClicked event.
        /// </summary>
        protected virtual void OnPropertyButtonClicked(PropertyButtonClickedEventArgs e)
        {
        }

        /// <summary>
        /// An empty body: only a subclass that overrides this can fill DisplayedValues, and
        /// otherwise a "list" property falls back to its converter's standard values, whereas
        /// SmartPropertyGrid's own method raises the grid's DisplayedValuesNeeded event.
        /// </summary>
        protected virtual void OnDisplayedValuesNeeded(DisplayedValuesNeededEventArgs e)
        {
        }

        #region type descriptor

        /// <summary>The object shown by the WinForms grid: its properties are the appended ones.</summary>
        private class GridObject : ICustomTypeDescriptor
        {
            private readonly PropertyDescriptorCollection _props;

            internal GridObject(PropertyGrid grid, List<Property> roots)
            {
                List<PropertyDescriptor> list = new List<PropertyDescriptor>();
                foreach (Property root in roots)
                    Collect(root, root.DisplayName, list);
                _props = new PropertyDescriptorCollection(list.ToArray());
            }

            private static void Collect(Property category, string categoryName, List<PropertyDescriptor> list)
            {
                if (!category.Visible)
                    return;
                foreach (Property child in category.Children)
                {
                    if (child.Value == null)
                        Collect(child, categoryName + " - " + child.DisplayName, list);
                    else if (child.Visible)
                        list.Add(new GridPropertyDescriptor(child, categoryName));
                }
            }

            public AttributeCollection GetAttributes() { return AttributeCollection.Empty; }
            public string GetClassName() { return null; }
            public string GetComponentName() { return null; }
            public TypeConverter GetConverter() { return new TypeConverter(); }
            public EventDescriptor GetDefaultEvent() { return null; }
            public PropertyDescriptor GetDefaultProperty() { return null; }
            public object GetEditor(Type editorBaseType) { return null; }
            public EventDescriptorCollection GetEvents() { return EventDescriptorCollection.Empty; }
            public EventDescriptorCollection GetEvents(Attribute[] attributes) { return EventDescriptorCollection.Empty; }
            public PropertyDescriptorCollection GetProperties() { return _props; }
            public PropertyDescriptorCollection GetProperties(Attribute[] attributes) { return _props; }
            /// <summary>This object owns every property (the descriptors know their targets; converters get them through their context)</summary>
            public object GetPropertyOwner(PropertyDescriptor pd)
            {
                return this;
            }
        }

        /// <summary>The context handed to converters and editors: Instance is the property's target.</summary>
        private class Context : ITypeDescriptorContext
        {
            private readonly GridPropertyDescriptor _descriptor;
            internal Context(GridPropertyDescriptor descriptor) { _descriptor = descriptor; }
            public IContainer Container { get { return null; } }
            public object Instance { get { return _descriptor.Property.Value.TargetInstance; } }
            public PropertyDescriptor PropertyDescriptor { get { return _descriptor; } }
            public object GetService(Type serviceType) { return null; }
            public bool OnComponentChanging() { return true; }
            public void OnComponentChanged() { }
        }

        /// <summary>Wraps the target's converter so that it always gets the property's context.</summary>
        private class ContextConverter : TypeConverter
        {
            private readonly GridPropertyDescriptor _descriptor;
            private readonly TypeConverter _inner;

            internal ContextConverter(GridPropertyDescriptor descriptor, TypeConverter inner) { _descriptor = descriptor; _inner = inner; }

            private ITypeDescriptorContext Ctx { get { return new Context(_descriptor); } }

            public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) { return _inner.CanConvertFrom(Ctx, sourceType); }
            public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType) { return _inner.CanConvertTo(Ctx, destinationType); }
            public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value) { return _inner.ConvertFrom(Ctx, culture, value); }
            public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType) { return _inner.ConvertTo(Ctx, culture, value, destinationType); }

            public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
            {
                return IsList || _inner.GetStandardValuesSupported(Ctx);
            }

            public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
            {
                return IsList || _inner.GetStandardValuesExclusive(Ctx);
            }

            public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
            {
                if (IsList)
                {
                    string[] texts = _descriptor.Property.Grid.DisplayedValues(_descriptor.Property);
                    if (texts != null)
                    {
                        List<object> values = new List<object>();
                        foreach (string t in texts)
                            values.Add(_inner.ConvertFrom(Ctx, null, t));
                        return new StandardValuesCollection(values.ToArray());
                    }
                }
                return _inner.GetStandardValues(Ctx);
            }

            private bool IsList
            {
                get { return _descriptor.Property.Feel != null && _descriptor.Property.Feel.Name == "list"; }
            }
        }

        /// <summary>Editor for the "button" feel: a click raises OnPropertyButtonClicked.</summary>
        private class ButtonEditor : UITypeEditor
        {
            public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context) { return UITypeEditorEditStyle.Modal; }

            public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
            {
                GridPropertyDescriptor d = context == null ? null : context.PropertyDescriptor as GridPropertyDescriptor;
                if (d != null)
                {
                    d.Property.Grid.ButtonClicked(d.Property);
                    return d.Property.Value.GetValue();
                }
                return value;
            }
        }

        /// <summary>One property of the grid, bound to its own target object.</summary>
        internal class GridPropertyDescriptor : PropertyDescriptor
        {
            internal readonly Property Property;
            private readonly PropertyDescriptor _inner;

            internal GridPropertyDescriptor(Property property, string category)
                : base("p" + property.Id, new Attribute[] { new CategoryAttribute(category), new DisplayNameAttribute(property.DisplayName), new DescriptionAttribute(property.Comment ?? string.Empty) })
            {
                Property = property;
                _inner = property.Value.Descriptor;
            }

            public override Type ComponentType { get { return Property.Value.TargetInstance != null ? Property.Value.TargetInstance.GetType() : typeof(GridObject); } }
            public override bool IsReadOnly { get { return Property.Value.ReadOnly || !Property.Enabled; } }
            public override Type PropertyType { get { return Property.Value.ValueType ?? typeof(object); } }
            public override TypeConverter Converter { get { return new ContextConverter(this, _inner != null ? _inner.Converter : TypeDescriptor.GetConverter(PropertyType)); } }

            public override object GetEditor(Type editorBaseType)
            {
                if (editorBaseType == typeof(UITypeEditor) && Property.Feel != null && Property.Feel.Name == "button")
                    return new ButtonEditor();
                return base.GetEditor(editorBaseType);
            }

            public override bool CanResetValue(object component) { return false; }
            public override void ResetValue(object component) { }
            public override bool ShouldSerializeValue(object component) { return false; }
            public override object GetValue(object component) { return Property.Value.GetValue(); }

            public override void SetValue(object component, object value)
            {
                Property.Grid.CommitValue(Property, value);
            }
        }

        #endregion
    }
}
