/*
 * Checks two ShareModule helpers. PropertyInfoHelper.writePropertyValue sets a property from a
 * value of another type by converting it, covering string to double, long to nullable short, int
 * to bool, overflow, and clearing with null. ValueObject is checked for its ordering and equality,
 * which compare numbers by value rather than as text.
 */
using System.Collections.Generic;
using Lorvinix.ShareModule;
using Xunit;

namespace Lorvinix.Tests
{
    public class ShareModuleTests
    {
        class Target
        {
            public double mDouble { get; set; }
            public short? mShort { get; set; }
            public bool mBool { get; set; }
            public string mText { get; set; }
        }

        [Fact]
        public void WritePropertyValueConvertsToThePropertyType()
        {
            var myTarget = new Target();
            PropertyInfoHelper.writePropertyValue(typeof(Target).GetProperty("mDouble"), myTarget, "2.5", null);
            // A long of 12 narrows into short?, so the conversion targets the type inside the
            // Nullable.
            PropertyInfoHelper.writePropertyValue(typeof(Target).GetProperty("mShort"), myTarget, 12L, null);
            PropertyInfoHelper.writePropertyValue(typeof(Target).GetProperty("mBool"), myTarget, 1, null);
            PropertyInfoHelper.writePropertyValue(typeof(Target).GetProperty("mText"), myTarget, "abc", null);
            Assert.Equal(2.5, myTarget.mDouble);
            Assert.Equal((short)12, myTarget.mShort);
            Assert.True(myTarget.mBool);
            Assert.Equal("abc", myTarget.mText);
            // 70000 exceeds short's maximum of 32767, so the conversion throws instead of
            // wrapping.
            Assert.Throws<System.OverflowException>(() =>
                PropertyInfoHelper.writePropertyValue(typeof(Target).GetProperty("mShort"), myTarget, 70000, null));
            // null clears a nullable property
            PropertyInfoHelper.writePropertyValue(typeof(Target).GetProperty("mShort"), myTarget, null, null);
            Assert.Null(myTarget.mShort);
        }

        [Fact]
        public void ValueObjectsOrderNumbersByValueAndTextByString()
        {
            var myList = new List<ValueObject> { new ValueObject("b", 10), new ValueObject("a", 2), new ValueObject("c", 1.4) };
            // Numeric ordering gives 1.4, 2, 10, that is c, a, b; comparing as strings would have
            // put "10" before "2".
            myList.Sort();
            Assert.Equal(new[] { "c", "a", "b" }, myList.ConvertAll(x => x.text).ToArray());
            // Equality goes by value and ignores the text, and it treats int 1 and string "1" as
            // equal.
            Assert.Equal(new ValueObject("x", 1), new ValueObject("y", "1"));
            Assert.NotEqual(new ValueObject("x", 1), new ValueObject("y", 1.4));
            // 3e9 lies beyond int's range yet still compares above 0, both here and in the
            // double-typed variant.
            Assert.True(new ValueObject("x", 0).CompareTo(new ValueObject("y", 3e9)) < 0);
            Assert.True(new ValueObject("x", "abc").CompareTo(new ValueObject("y", "abd")) < 0);
            Assert.True(new ValueObject<double>("x", 1).CompareTo(new ValueObject<double>("y", 1.4)) < 0);
            Assert.True(new ValueObject<double>("x", 3e9).CompareTo(new ValueObject<double>("y", 0)) > 0);
        }
    }
}
