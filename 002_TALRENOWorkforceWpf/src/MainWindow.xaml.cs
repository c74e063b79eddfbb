/*
 * Declares the three modes as an enum whose implicit underlying values are 0, 1 and 2.
 */
namespace TALRENO.Workforce.Wpf
{
    public enum AuthMode { SignIn, Setup, ChangePassword }
}
