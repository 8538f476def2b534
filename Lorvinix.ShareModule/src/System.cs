/*
 * Provides shared building blocks: result envelopes that pair an EMHandleResult code with a
 * payload, a reflection helper that converts values into typed properties, resource-backed
 * attributes, and text/value pairs for list binding. HandleResult<T> and
 * HandleStatusResult<TStatus,TValue> carry the code plus a value. HandleResult fixes the payload
 * to string, and HandleInfoResult<T> exposes the status slot as mInfo text. Each result type keeps
 * static OK and Fail instances, one per closed generic type, shared by all callers. ValueObject
 * types compare by value: numerically when both values are numeric, otherwise by their string
 * form.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using Microsoft.VisualBasic;
using Newtonsoft.Json;

namespace Lorvinix.ShareModule
{
    /// <summary>
    /// With OptIn, Json.NET writes only the two JsonProperty fields; the static instances are never
    /// part of the payload.
    /// </summary>
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class HandleResult<T>
    {
        [JsonProperty]
        public EMHandleResult mResult;

        [JsonProperty]
        public T mValue;

        /// <summary>
        /// There is one instance per closed type T, shared by all callers; its fields are public,
        /// so calling setValue on it changes the result every later user of mOKResult gets.
        /// </summary>
        public static HandleResult<T> mOKResult = new HandleResult<T>(EMHandleResult.handleOK);

        public static HandleResult<T> mFailResult = new HandleResult<T>(EMHandleResult.handleFail);

        /// <summary>
        /// mResult stays at the enum default 0, which is no named EMHandleResult member, until a
        /// setter assigns it.
        /// </summary>
        public HandleResult()
        {
        }

        /// <summary>
        /// Returns this same instance, not a copy, so changes made through either reference are
        /// shared.
        /// </summary>
        public HandleResult<T> getSelf()
        {
            return this;
        }

        public void setValue(EMHandleResult pResult, T pValue)
        {
            mResult = pResult;
            mValue = pValue;
        }

        public HandleResult(EMHandleResult pResult)
        {
            mResult = pResult;
        }

        public HandleResult(EMHandleResult pResult, T pValue)
        {
            setValue(pResult, pValue);
        }

        /// <summary>
        /// Builds a fresh instance, so unlike the shared statics it can carry a value; the code is
        /// stored as given.
        /// </summary>
        public static HandleResult<T> createNotOKResult(EMHandleResult pResult, T pValue)
        {
            return new HandleResult<T>(pResult, pValue);
        }
    }

    /// <summary>
    /// Fixes T to string; its static fields hide the base statics of the same name, so
    /// HandleResult.mOKResult and HandleResult&lt;string&gt;.mOKResult are two separate objects.
    /// </summary>
    public class HandleResult : HandleResult<string>
    {
        public static HandleResult mOKResult = new HandleResult(EMHandleResult.handleOK);

        public static HandleResult mFailResult = new HandleResult(EMHandleResult.handleFail);

        public HandleResult()
        {
        }

        public HandleResult(EMHandleResult pResult)
            : base(pResult)
        {
        }

        /// <summary>
        /// The base parameterless constructor runs first, then setValue fills both fields.
        /// </summary>
        public HandleResult(EMHandleResult pResult, string pValue)
        {
            setValue(pResult, pValue);
        }

        public static HandleResult createNotOKResult(EMHandleResult pResult, string pInfo)
        {
            return new HandleResult(pResult, pInfo);
        }
    }

    /// <summary>
    /// Reuses the status slot of HandleStatusResult as string info text, alongside a payload of
    /// type T.
    /// </summary>
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class HandleInfoResult<T> : HandleStatusResult<string, T>
    {
        /// <summary>
        /// The new keyword hides the base statics, so each of these is its own shared instance
        /// typed as HandleInfoResult&lt;T&gt;.
        /// </summary>
        public new static HandleInfoResult<T> mOKResult = new HandleInfoResult<T>(EMHandleResult.handleOK);

        public new static HandleInfoResult<T> mFailResult = new HandleInfoResult<T>(EMHandleResult.handleFail);

        /// <summary>
        /// Reads and writes mStatus directly, so a value set through either name is visible through
        /// the other.
        /// </summary>
        public string mInfo
        {
            get
            {
                return mStatus;
            }
            set
            {
                mStatus = value;
            }
        }
        public HandleInfoResult()
        {
        }

        /// <summary>
        /// Sets the code and the info but leaves mValue as it was.
        /// </summary>
        public void setInfo(EMHandleResult pResult, string pInfo)
        {
            mResult = pResult;
            mStatus = pInfo;
        }

        public HandleInfoResult(EMHandleResult pResult)
            : base(pResult)
        {
        }

        public HandleInfoResult(EMHandleResult pResult, T pValue)
        {
            setValue(pResult, pValue);
        }

        public HandleInfoResult(EMHandleResult pResult, string pInfo)
        {
            setInfo(pResult, pInfo);
        }
        public static HandleInfoResult<T> createNotOKResult(EMHandleResult pResult, string pInfo)
        {
            return new HandleInfoResult<T>(pResult, pInfo);
        }

        /// <summary>
        /// Always carries handleOK, and mInfo stays null.
        /// </summary>
        public static HandleInfoResult<T> createOKResult(T pValue)
        {
            return new HandleInfoResult<T>(EMHandleResult.handleOK, pValue);
        }
    }

    /// <summary>
    /// Carries a code, a payload and a status; the status is kept apart from the value so a failure
    /// can report why without a payload.
    /// </summary>
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class HandleStatusResult<TStatus, TValue>
    {
        [JsonProperty]
        public EMHandleResult mResult;

        [JsonProperty]
        public TValue mValue;

        /// <summary>
        /// It has no JsonProperty, so under OptIn the status (and with it mInfo) is lost on a JSON
        /// round trip.
        /// </summary>
        public TStatus mStatus;

        public static HandleStatusResult<TStatus, TValue> mOKResult = new HandleStatusResult<TStatus, TValue>(EMHandleResult.handleOK);

        public static HandleStatusResult<TStatus, TValue> mFailResult = new HandleStatusResult<TStatus, TValue>(EMHandleResult.handleFail);

        public HandleStatusResult()
        {
        }

        public HandleStatusResult<TStatus, TValue> getSelf()
        {
            return this;
        }

        public void setValue(EMHandleResult pResult, TValue pValue)
        {
            mResult = pResult;
            mValue = pValue;
        }

        /// <summary>
        /// Leaves mValue untouched, so a status can be added to a result that already holds a
        /// value.
        /// </summary>
        public void setStatus(EMHandleResult pResult, TStatus pStatus)
        {
            mResult = pResult;
            mStatus = pStatus;
        }

        public HandleStatusResult(EMHandleResult pResult)
        {
            mResult = pResult;
        }

        public HandleStatusResult(EMHandleResult pResult, TValue pValue)
        {
            setValue(pResult, pValue);
        }

        public HandleStatusResult(EMHandleResult pResult, TStatus pStatus)
        {
            setStatus(pResult, pStatus);
        }

        public static HandleStatusResult<TStatus, TValue> createNotOKResult(EMHandleResult pResult, TStatus pStatus)
        {
            return new HandleStatusResult<TStatus, TValue>(pResult, pStatus);
        }

        public static HandleStatusResult<TStatus, TValue> createOKResult(TValue pValue)
        {
            return new HandleStatusResult<TStatus, TValue>(EMHandleResult.handleOK, pValue);
        }
    }

    /// <summary>
    /// Writes a value into a property by reflection, converting it first when the property is one
    /// of the listed numeric or bool types or their nullable forms, so callers can pass, for
    /// example, a string or a long.
    /// </summary>
    public class PropertyInfoHelper
    {
        public static void writePropertyValue(System.Reflection.PropertyInfo pInfo, object pDataObject, object pValue, int? pIndex)
        {
            object[] myIndex;
            // A non-null pIndex becomes the single index argument for an indexed property; null
            // means a plain property.
            if (pIndex != null)
            {
                myIndex = new object[] { pIndex };
            }
            else
            {
                myIndex = null;
            }

            // A null pValue clears a nullable target; the conversions below would make it 0 or
            // false.
            if (pValue == null && Nullable.GetUnderlyingType(pInfo.PropertyType) != null)
            {
                pInfo.SetValue(pDataObject, null, myIndex);
            }
            else if (pInfo.PropertyType == typeof(double) || pInfo.PropertyType == typeof(double?))
            {
                // Convert parses strings with the current culture, so "3.5" gives 3.5 only where
                // the decimal separator is a point.
                pInfo.SetValue(pDataObject, Convert.ToDouble(pValue), myIndex);
            }
            else if (pInfo.PropertyType == typeof(float) || pInfo.PropertyType == typeof(float?))
            {
                pInfo.SetValue(pDataObject, Convert.ToSingle(pValue), myIndex);
            }
            else if (pInfo.PropertyType == typeof(Int16) || pInfo.PropertyType == typeof(Int16?))
            {
                // Out-of-range input throws OverflowException; for example, 40000 does not fit
                // Int16.
                pInfo.SetValue(pDataObject, Convert.ToInt16(pValue), myIndex);
            }
            else if (pInfo.PropertyType == typeof(UInt16) || pInfo.PropertyType == typeof(UInt16?))
            {
                pInfo.SetValue(pDataObject, Convert.ToUInt16(pValue), myIndex);
            }
            else if (pInfo.PropertyType == typeof(UInt32) || pInfo.PropertyType == typeof(UInt32?))
            {
                pInfo.SetValue(pDataObject, Convert.ToUInt32(pValue), myIndex);
            }
            else if (pInfo.PropertyType == typeof(int) || pInfo.PropertyType == typeof(int?))
            {
                // Fractions round to the nearest even number: 2.5 becomes 2 and 3.5 becomes 4.
                pInfo.SetValue(pDataObject, Convert.ToInt32(pValue), myIndex);
            }
            else if (pInfo.PropertyType == typeof(bool) || pInfo.PropertyType == typeof(bool?))
            {
                // Numbers map to false for 0 and true otherwise; strings must read "True" or
                // "False", so "1" throws FormatException.
                pInfo.SetValue(pDataObject, Convert.ToBoolean(pValue), myIndex);
            }
            else if (pInfo.PropertyType == typeof(decimal) || pInfo.PropertyType == typeof(decimal?))
            {
                pInfo.SetValue(pDataObject, Convert.ToDecimal(pValue), myIndex);
            }
            else
            {
                // Any other type, such as long, byte or string, gets pValue unconverted, so its
                // runtime type must already fit the property or SetValue throws ArgumentException.
                pInfo.SetValue(pDataObject, pValue, myIndex);
            }
        }
    }

    /// <summary>
    /// The text is looked up each time the attribute instance is created, from the resources named
    /// after pType's full name in pType's assembly.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class SRDescriptionAttribute : DescriptionAttribute
    {
        public SRDescriptionAttribute(Type pType, string pNameRes)
            : base(SupportResource.getStringFromResByType(pType, pNameRes))
        {
        }
    }

    /// <summary>
    /// Uses the same lookup as SRDescriptionAttribute to supply the display name.
    /// </summary>
    public class SRDisplayNameAttribute : DisplayNameAttribute
    {
        public SRDisplayNameAttribute(Type pType, string pNameRes)
            : base(SupportResource.getStringFromResByType(pType, pNameRes))
        {
        }
    }

    public class SupportResource
    {
        /// <summary>
        /// Creates a new ResourceManager on each call with base name pType.FullName; a null culture
        /// means the current UI culture, and GetString returns null for an unknown key.
        /// </summary>
        public static string getStringFromResByType(Type pType, string pNameRes, System.Globalization.CultureInfo pResourceCulture = null)
        {
            System.Resources.ResourceManager myResource = new System.Resources.ResourceManager(pType.FullName, pType.Assembly);
            return myResource.GetString(pNameRes, pResourceCulture);
        }

        public static Bitmap getImageFromResByType(Type pType, string pNameRes, System.Globalization.CultureInfo pResourceCulture = null)
        {
            System.Resources.ResourceManager myResource = new System.Resources.ResourceManager(pType.FullName, pType.Assembly);
            // The cast throws InvalidCastException if the resource is not a Bitmap; a missing key
            // gives null.
            return (Bitmap)myResource.GetObject(pNameRes, pResourceCulture);
        }
    }

    /// <summary>
    /// A plain mutable pair of two values of the same type, with no equality or ordering.
    /// </summary>
    public class TwoValue<T>
    {
        public T mFirstValue;

        public T mSecondValue;

        public TwoValue(T pFirstValue, T pSecondValue)
        {
            mFirstValue = pFirstValue;
            mSecondValue = pSecondValue;
        }
    }

    /// <summary>
    /// A text/value pair for list binding; displayMemeber and valueMember hold the property names
    /// as strings, so renaming text or theValue breaks any binding that uses these constants.
    /// </summary>
    public class ValueObject : IComparable
    {
        public const string displayMemeber = "text";

        public const string valueMember = "theValue";

        private string m_text;

        private object m_value;

        public string text
        {
            set
            {
                m_text = value;
            }

            get
            {
                return m_text;
            }
        }

        public object theValue
        {
            set
            {
                m_value = value;
            }

            get
            {
                return m_value;
            }
        }

        /// <summary>
        /// Equality follows CompareTo, so values 5 and "5" are equal even when the texts differ.
        /// </summary>
        public override bool Equals(object obj)
        {
            return CompareTo(obj) == 0;
        }

        /// <summary>
        /// Equal values hash alike: numbers by their value, anything else by its text.
        /// </summary>
        public override int GetHashCode()
        {
            if (Microsoft.VisualBasic.CompilerServices.Versioned.IsNumeric(theValue))
                return Conversion.Val(theValue).GetHashCode();
            // A null theValue hashes to 0, which matches two null values comparing equal.
            return theValue?.ToString().GetHashCode() ?? 0;
        }

        public ValueObject(String pText, object pValue)
        {
            text = pText;
            theValue = pValue;
        }

        /// <summary>
        /// A null or non-ValueObject argument gives -1, so this object sorts first; text never
        /// takes part in the comparison.
        /// </summary>
        public int CompareTo(object obj)
        {
            if (obj == null)
            {
                return -1;
            }
            else
            {
                if (obj is ValueObject)
                {
                    ValueObject compareValue = (ValueObject)obj;

                    if (theValue == null && compareValue.theValue == null)
                        return 0;
                    else if (Microsoft.VisualBasic.CompilerServices.Versioned.IsNumeric(theValue) && Microsoft.VisualBasic.CompilerServices.Versioned.IsNumeric(compareValue.theValue))
                    {
                        // Numeric values compare by value, so 1.4 sorts after 1.
                        return Conversion.Val(theValue).CompareTo(Conversion.Val(compareValue.theValue));
                    }
                    else
                    {
                        // Mixed or non-numeric values compare as strings using current-culture
                        // rules; a null string sorts first, so a null value against 5 gives a
                        // negative result.
                        return string.Compare(theValue?.ToString(), compareValue.theValue?.ToString());
                    }
                }
                else
                {
                    return -1;
                }
            }
        }

        /// <summary>
        /// Bound controls that call ToString show the text rather than the value.
        /// </summary>
        public override string ToString()
        {
            return text;
        }
    }

    /// <summary>
    /// mText and mValue are virtual so subclasses can redirect their storage; mUDData is extra data
    /// that comparisons ignore.
    /// </summary>
    public class ValueObject<T> : IComparable<ValueObject<T>>
    {
        public const string displayMemeber = "mText";

        public const string valueMember = "mValue";

        protected string _text;

        protected T _value;

        public string mUDData;

        public virtual string mText
        {
            get
            {
                return _text;
            }
            set
            {
                _text = value;
            }
        }

        public virtual T mValue
        {
            get
            {
                return _value;
            }
            set
            {
                _value = value;
            }
        }



        /// <summary>
        /// This overloads Equals rather than overriding it, and GetHashCode is not overridden, so
        /// Equals(object), hashing and dictionary lookups still use reference identity.
        /// </summary>
        public bool Equals(ValueObject<T> pOther)
        {
            return CompareTo(pOther) == 0;
        }

        public ValueObject()
        {
        }

        public ValueObject(string pText, T pValue)
        {
            mText = pText;
            mValue = pValue;
        }

        public override string ToString()
        {
            return mText;
        }

        /// <summary>
        /// For a value type T the null check never matches; a null pOther gives -1.
        /// </summary>
        public int CompareTo(ValueObject<T> pOther)
        {
            if (pOther != null)
            {
                if (mValue == null && pOther.mValue == null)
                    return 0;
                else if (Microsoft.VisualBasic.CompilerServices.Versioned.IsNumeric(mValue) && Microsoft.VisualBasic.CompilerServices.Versioned.IsNumeric(pOther.mValue))
                {
                    // Numeric values compare by value, as in the non-generic CompareTo.
                    return Conversion.Val(mValue).CompareTo(Conversion.Val(pOther.mValue));
                }
                else
                {
                    // For example, "10" and "9" reach this line only when one of them is not
                    // numeric; if both are numeric they compare as 10 and 9 and do not fall
                    // through.
                    return string.Compare(mValue?.ToString(), pOther.mValue?.ToString());
                }
            }
            else
            {
                return -1;
            }
        }

        /// <summary>
        /// Fits Comparison&lt;ValueObject&lt;T&gt;&gt;, so it can be passed to List.Sort to order
        /// by display text; both arguments must be non-null because mText is read directly.
        /// </summary>
        public static int compareByText(ValueObject<T> x, ValueObject<T> y)
        {
            return string.Compare(x.mText, y.mText);
        }
    }

    //单参数类（重用声明类）
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class OneParameter<T>
    {
        [JsonProperty]
        public T mValue;

        /// <summary>
        /// The parameterless constructor lets Json.NET create the object before it fills mValue.
        /// </summary>
        public OneParameter()
        {
        }

        public OneParameter(T pValue)
        {
            mValue = pValue;
        }
    }
    //双参数类（重用声明类）
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class TwoParameter<T1, T2>
    {
        [JsonProperty]
        public T1 mValue1;

        [JsonProperty]
        public T2 mValue2;

        public TwoParameter()
        {
        }

        public TwoParameter(T1 pValue1, T2 pValue2)
        {
            mValue1 = pValue1;
            mValue2 = pValue2;
        }
    }

    /// <summary>
    /// Values are distinct bits, though nothing combines them.
    /// </summary>
    public enum EMHandleResult
    {
        handleEnd = 1,

        handleContinue = 2,

        handleFail = 4,

        /// <summary>
        /// This is the code that every static mOKResult and every createOKResult carry.
        /// </summary>
        handleOK = 8
    }
}
