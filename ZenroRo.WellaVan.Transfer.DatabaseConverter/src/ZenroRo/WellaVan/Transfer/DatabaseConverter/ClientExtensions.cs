using System;
using System.ComponentModel.Composition;
using System.Security.Cryptography;
using System.ServiceModel;
using Microsoft.VisualBasic.CompilerServices;

namespace ZenroRo.WellaVan.Transfer.DatabaseConverter
{
    static class ClientExtensions
    {
        public static void AbortOrClose(ICommunicationObject client)
        {
            if (client == null) throw new ArgumentNullException("client");

            if (client.State == CommunicationState.Faulted)
            {
                client.Abort();
            }
            else
            {
                try
                {
                    client.Close();
                }
                catch (CommunicationException ex)
                {
                    ProjectData.SetProjectError(ex);
                    client.Abort();
                    ProjectData.ClearProjectError();
                }
            }
        }
    }
}
