/*
 * Declares an empty public class that has no members or behavior.
 */
namespace Lorvinix.ShareModule
{
    public class Class1
    {
    }
}
