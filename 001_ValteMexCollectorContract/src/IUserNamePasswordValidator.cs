/*
 * Declares a yes-or-no check of a user name and password pair.
 */
namespace ValteMex.Collector.Contract
{
    public interface IUserNamePasswordValidator
    {
        bool IsValid(string userName, string password);
    }
}
