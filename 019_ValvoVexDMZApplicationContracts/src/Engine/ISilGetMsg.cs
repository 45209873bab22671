/*
 * Looks up message text by number, with overloads taking zero, one or two string arguments.
 */
namespace ValvoVex.DMZ.Application.Contracts.Engine
{
    public interface ISILGetMsg
    {
        string GetMsg(int MsgNum);

        string GetMsg(int MsgNum, string sArg1);

        string GetMsg(int MsgNum, string sArg1, string sArg2);
    }
}
