// Stand-in for the Rebex library (members used by RenroLin only): MX look-ups on the DnsClient package.
using System;
using System.Linq;
using System.Net;
using global::DnsClient;

namespace Rebex.Net
{
    public class DnsClient
    {
        /// <summary>The system's DNS servers.</summary>
        public static string[] GetDnsList()
        {
            return NameServer.ResolveNameServers().Select(n => n.Address).ToArray();
        }
    }

    public class MXResolver
    {
        private readonly string[] marrServers;

        public MXResolver(string[] dnsServers)
        {
            marrServers = dnsServers;
            Timeout = 5000;
        }

        /// <summary>Milliseconds.</summary>
        public int Timeout { get; set; }

        /// <summary>MX host names by preference; empty when the domain has none.</summary>
        public string[] Resolve(string domain)
        {
            var oOptions = new LookupClientOptions(marrServers.Select(IPAddress.Parse).ToArray())
            {
                Timeout = TimeSpan.FromMilliseconds(Timeout),
                UseCache = false,
            };
            IDnsQueryResponse oResponse;
            try
            {
                oResponse = new LookupClient(oOptions).Query(domain, QueryType.MX);
            }
            catch (DnsResponseException ex)
            {
                throw new DnsException(ex.Message, ex.Code.ToString(), ex);
            }
            if (oResponse.HasError && oResponse.Header.ResponseCode != DnsHeaderResponseCode.NotExistentDomain)
                throw new DnsException(oResponse.ErrorMessage, oResponse.Header.ResponseCode.ToString(), null);
            return oResponse.Answers.MxRecords().OrderBy(r => r.Preference)
                .Select(r => r.Exchange.Value.TrimEnd('.')).ToArray();
        }
    }

    public class DnsException : Exception
    {
        internal DnsException(string strMessage, string strStatus, Exception exInner)
            : base(strMessage, exInner)
        {
            Status = strStatus;
        }

        /// <summary>The DNS error's name.</summary>
        public string Status { get; private set; }
    }
}
