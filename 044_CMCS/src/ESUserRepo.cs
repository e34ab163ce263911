/*
 * Part of a BOSet-derived user repository, holding a fixed home object id and an ESHome reference.
 */
using System.Xml.Serialization;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography;
using NM = NM2007.CellPositionManagement;
using Newtonsoft.Json;
using System.Net.Mail;

/// <summary>
/// 用户操作
/// </summary>
public partial class ESUserRepo : BOSet
{
    private const int HomeObjectId = 1100; // Home对象

    private ESHome home;
}
