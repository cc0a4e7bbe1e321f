/*
 * Names three permission kinds: viewing status, starting, and stopping.
 */
namespace FenleTia.App_Code
{
    public enum PermissionTypeEnum { CanViewStatus, CanStart, CanStop}
}
