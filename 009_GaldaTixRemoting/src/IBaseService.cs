/*
 * Liveness probe that every remote contract inherits and that clients call on connect.
 */
namespace GaldaTix.Remoting
{
    public interface IBaseService
    {
        bool Exists();
    }
}
