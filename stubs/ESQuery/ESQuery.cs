// Stand-in for the entitlement service (a server of the maker's): a query for a serial and product
// number is answered from the sandbox's entitlement records, $SANDBOX/entitlements (lines
// "serial,product number,end date yyyy-M-d"), with the EsReply the warranty tool reads; an unknown
// serial gets an EsReply holding an error. Each query is recorded in $SANDBOX/calls.log.
using System;
using System.IO;
using System.Linq;

public class ESQuery
{
    public ESQuery(string serial, string productNumber, string country, string user, string password)
    {
        string sandbox = Environment.GetEnvironmentVariable("SANDBOX") ?? ".";
        File.AppendAllText(Path.Combine(sandbox, "calls.log"), "ESQuery " + serial + " " + productNumber + " " + country + Environment.NewLine);
        string records = Path.Combine(sandbox, "entitlements");
        string[] record = (File.Exists(records) ? File.ReadAllLines(records) : new string[0])
            .Select(l => l.Split(',')).FirstOrDefault(r => r.Length == 3 && r[0] == serial && r[1] == productNumber);
        Reply = record == null
            ? "<EsReply><Error><Code>404</Code><Message>Unknown serial number</Message></Error></EsReply>"
            : "<EsReply><CombinedUnitEntitlement><SerialNumber>" + serial + "</SerialNumber><ProductNumber>" + productNumber
              + "</ProductNumber><OverallWarrantyEndDate>" + record[2] + "</OverallWarrantyEndDate></CombinedUnitEntitlement></EsReply>";
    }

    public string Reply { get; private set; }
}
