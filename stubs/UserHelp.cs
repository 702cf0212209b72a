// Stand-in for the UserHelp library, which the add-in hands its registration class at load; here
// nothing reads it.
namespace UserHelp
{
    public static class UserHelp
    {
        public static void UserInit(object user) { }
    }
}
