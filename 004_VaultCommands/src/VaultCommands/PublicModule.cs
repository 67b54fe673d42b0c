/*
 * Holds one static flag, set when the open file is the latest unlocked Vault version.
 */
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Connections;
using Autodesk.DataManagement.Client.Framework.Vault.Currency.Entities;
using VaultAPI_Interface;


namespace VaultCommands
{
    static class PublicModule
    {
        public static bool oLatestFile;
    }
}
