/*
 * Supplies XAML with the values of one enum type, each paired with display text, for use as a list
 * source. A constructor takes the enum type and passes it through the EnumType setter, which
 * checks it. ProvideValue then lists the values, sorts them if asked to, and builds one
 * EnumerationMember per value, with its text from GetDescription.
 */
#region Using Directives

using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Markup;

#endregion

namespace SensorConfigurationTool.ViewModels
{
    public class EnumerationExtension : MarkupExtension
    {
        #region Data

        /// <summary>
        /// Holds the enum type with any Nullable wrapper removed, so Nullable&lt;E&gt; is stored as
        /// E.
        /// </summary>
        private Type _enumType;
        public bool SortLowestToHighest { get; set; }

        #endregion

        #region Constructors

        /// <summary>
        /// A null type throws before EnumType is set. Any non-enum type is rejected by the setter
        /// with ArgumentException.
        /// </summary>
        public EnumerationExtension(Type enumType)
        {
            SortLowestToHighest = false;

            if (enumType == null)
            {
                throw new ArgumentNullException("enumType");
            }

            EnumType = enumType;
        }

        public EnumerationExtension(Type enumType, bool sortLowestToHighest)
        {
            SortLowestToHighest = sortLowestToHighest;

            if (enumType == null)
            {
                throw new ArgumentNullException("enumType");
            }

            EnumType = enumType;
        }

        #endregion

        #region Properties

        public Type EnumType
        {
            get { return _enumType; }
            private set
            {
                if (_enumType == value) return;

                // GetUnderlyingType returns null for a type that is not Nullable, so the ?? keeps
                // such a type as given; for Nullable<E> it yields E.
                var enumType = Nullable.GetUnderlyingType(value) ?? value;

                if (!enumType.IsEnum)
                {
                    throw new ArgumentException("Type must be an Enum.");
                }

                _enumType = enumType;
            }
        }

        public ObservableCollection<Enum> EnumCollection { get; set; }

        #endregion

        #region ProvideValue

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            var enumValues = Enum.GetValues(EnumType);

            if (SortLowestToHighest == false)
            {
                return (from object enumValue in enumValues
                        select new EnumerationMember
                        {
                            Value = enumValue,
                            Description = GetDescription(enumValue)
                        }).ToArray();

            }


            // Array.Sort orders the values by the enum's own comparison, which uses the underlying
            // numbers, so members worth 5, -1 and 2 come out as -1, 2, 5.
            var ascendingEnumValues = Enum.GetValues(EnumType);
            Array.Sort(ascendingEnumValues);
            return (from object enumValue in ascendingEnumValues
                    select new EnumerationMember
                    {
                        Value = enumValue,
                        Description = GetDescription(enumValue)
                    }).ToArray();

        }
        #endregion

        protected string GetDescription(object enumValue)
        {
            // Finds the enum field named by the value's ToString and reads a DescriptionAttribute
            // declared directly on it. Values from Enum.GetValues are all named members, so each
            // one has a field.
            var descriptionAttribute = EnumType
                .GetField(enumValue.ToString())
                .GetCustomAttributes(typeof(DescriptionAttribute), false)
                .FirstOrDefault()
                as DescriptionAttribute;

            // Without the attribute, the member name is used, so an undecorated member Low is
            // shown as Low.
            return descriptionAttribute != null
                ? descriptionAttribute.Description
                : enumValue.ToString();
        }

        #region Nested Type: EnumerationMember

        /// <summary>
        /// One list entry: Value is the boxed enum value to bind against, and Description is the
        /// text to display.
        /// </summary>
        public class EnumerationMember
        {
            public string Description { get; set; }
            public object Value { get; set; }
        }

        #endregion
    }
}
