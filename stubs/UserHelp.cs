// Stand-in for the UserHelp library, which the add-in hands its registration class at load; here it
// keeps the object it is given.
namespace UserHelp
{
    public static class UserHelp
    {
        public static object User { get; private set; }

        public static void UserInit(object user) => User = user;
    }
}
