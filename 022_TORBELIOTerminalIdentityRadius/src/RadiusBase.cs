/*
 * Authenticates a user name and password against a RADIUS server as the ITerminalIdenty
 * implementation. Init reads debug, log path and retry settings from the IIdentyBase. ValidateUser
 * then runs InternalValidateUser once, or through InternalRetryValidateUser, which repeats it
 * after errors. Each attempt rereads all server settings, builds the RADIUS user name from a
 * template, fills %KEYWORD% placeholders from a per-call transdata value, adds attributes listed
 * in an INI file and sends an Access-Request. It can answer an Access-Challenge with a second
 * request. Every failure is logged and reported as ResultError instead of being thrown.
 */
using TORBELIO.Terminal.IdentyInterface;
using System;
using System.IO;
using System.Security.Cryptography;

using System.Text;
using System.Net;
using TORBELIO.INI;
using TORBELIO.Terminal.IdentityRadius.Attributes;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using IdentyRetrunvals = TORBELIO.Terminal.IdentyInterface.ITerminalIdenty.IdentyRetrunvals;
using Attribute = TORBELIO.Terminal.IdentityRadius.Attributes.Attribute;

namespace TORBELIO.Terminal.IdentityRadius
{

    /// <summary>
    /// Radius
    /// </summary>
    public class RadiusBase : ITerminalIdenty
    {


        #region Membervariablen
        /// <summary>
        /// Settings source for every attempt; it is assigned in Init and read again on each
        /// validation.
        /// </summary>
        private IIdentyBase _base;
        #endregion Membervariablen

        #region IB -> ITerminalIdenty -> ValidateUser
        /// <summary>
        /// Checks the Authentification with Radius to RadiusServer.
        /// </summary>
        /// <param name="UserProperty">The Reference to UserProperty</param>
        /// <param name="Username">The Username</param>
        /// <param name="Password">The Password</param>
        /// <param name="UserData">User Data</param>
        /// <returns></returns>
        public IdentyRetrunvals ValidateUser(ITerminalUserProperty UserProperty, string Username, string Password, string UserData)
        {
            // A positive RadiusRetryCount from Init selects the retry path, while zero or a
            // negative value sends a single attempt. Each call gets a fresh session GUID and an
            // empty token, so %TOKEN% expands to an empty string on this path.
            if (retryauth > 0)
                return InternalRetryValidateUser(UserProperty, Username, Password, UserData, Guid.NewGuid(), "");
            else
                return InternalValidateUser(UserProperty, Username, Password, UserData, Guid.NewGuid(), "");
        }
        #endregion IB -> ITerminalIdenty -> ValidateUser

        #region  internal Methods



        /// <summary>
        /// Repeats InternalValidateUser up to retryauth times (Init caps it at 10), reusing the
        /// same session ID and token. Only a definite answer (success, fail, not supported) stops
        /// early. ResultError, ResultToken or any other value sleeps retrywaittime milliseconds and
        /// tries again, including after the last attempt. Example: retryauth 3, wait 500 and a
        /// server that never answers gives three attempts, about 1.5 s of sleep and ResultError.
        /// </summary>
        internal IdentyRetrunvals InternalRetryValidateUser(ITerminalUserProperty UserProperty, string Username, string Password, string UserData, Guid Session_ID, string Token)
        {

            // Stays ResultError when retryauth is not positive and the loop never runs.
            IdentyRetrunvals retValue = IdentyRetrunvals.ResultError;
            int count = 0;
            try
            {



                for (count = 0; count < retryauth; count++)
                {
                    retValue = InternalValidateUser(UserProperty, Username, Password, UserData, Session_ID, Token);
                    // A definite answer ends the retries; an error or timeout tries again.
                    if (retValue == IdentyRetrunvals.NotSupported || retValue == IdentyRetrunvals.ResultFail || retValue == IdentyRetrunvals.ResultSuccessful)
                    {
                        if (_DoLog)
                        {
                            // count is zero-based, so a definite answer on the first attempt logs
                            // Retry Count: 0.
                            LogError("[DEBUG] Retry Count: " + count.ToString() + " Return with result: " + retValue.ToString());
                        }
                        return retValue;
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(retrywaittime); // wait the radius server is may inactive on next nas for response
                                                                      // sleeping option can be used for dynamic network
                    }
                }

                // Reached only when no attempt gave a definite answer; count then equals retryauth
                // and retValue holds the last attempt's result.
                if (_DoLog)
                {
                    LogError("[DEBUG] Retry Count: " + count.ToString() + " Return with result: " + retValue.ToString());
                }


            }
            catch (Exception ex)
            {
                // InternalValidateUser catches its own exceptions, so this mainly covers
                // Thread.Sleep rejecting an out-of-range wait time.
                retValue = IdentyRetrunvals.ResultError;
                LogError(ex.ToString());
            }
            return retValue;
        }

        /// <summary>
        /// Performs one RADIUS authentication. Settings are reread from _base on every call, so
        /// changes take effect without a new Init. The result is ResultSuccessful for Access-Accept
        /// or an accepted challenge, and ResultFail for any other reply packet. It is ResultError
        /// when no reply arrives, a setting is invalid or any exception occurs. The call also
        /// overwrites _UsedDomainName.
        /// </summary>
        internal IdentyRetrunvals InternalValidateUser(ITerminalUserProperty UserProperty, string Username, string Password, string UserData, Guid Session_ID, string Token)
        {

            // Kept as ResultError when the server returns no packet, which makes the retry loop
            // try again.
            IdentyRetrunvals retValue = IdentyRetrunvals.ResultError;           // Return Value for Function

            try
            {
                #region Radius Settings Load
                        // Always replaced by the parsed setting below, or the call fails; the
                        // initial value only satisfies definite assignment.
                        TORBELIO.Terminal.IdentityRadius.Attributes.ServiceType _ServiceType = TORBELIO.Terminal.IdentityRadius.Attributes.ServiceType.Framed;

                        // Empty by default; the server resolution below then throws and the
                        // attempt ends in ResultError.
                        string _RadiusServer = _base.get_Setting("RadiusServer", "");
                        UInt16 _RadiusServer_Port = 1645;


                        // These three settings are placeholder templates passed through
                        // generatevalue. By default the user field becomes the templated user
                        // name, the password field the password and the challenge field the token.
                        string _RadiusServerUserField = _base.get_Setting("RadiusServerUserField", "%USERNAMETEMPLATE%");                 ///User Name
                        string _RadiusServerPasswordField = _base.get_Setting("RadiusServerPasswordField", "%PASSWORD%");                   /// PW
                        string _RadiusServerChallengeField = _base.get_Setting("RadiusServerChallengeField", "%TOKEN%");                    /// Challenge state field for the authentification cycle


                        // Empty by default, which triggers the host-address lookup below.
                        string _RadiusNasIP = _base.get_Setting("RadiusServerNasIP", "");

                        string _RadiusServerServiceType = _base.get_Setting("RadiusServerServiceType", "Framed");

                        // TryParse zeroes the out value on failure, so the default is restored
                        // explicitly; the same pattern repeats for each numeric and boolean
                        // setting below. Values outside 0 to 65535 also fall back to 1645.
                        if (!UInt16.TryParse(_base.get_Setting("RadiusServerPort", "1645"), out _RadiusServer_Port))
                        {
                            _RadiusServer_Port = 1645;
                        }

                int _RadiusServer_SendTimeout = 5000;
                 if (!int.TryParse(_base.get_Setting("RadiusServerSendTimeout", "5000"),out _RadiusServer_SendTimeout))
                 {
                     _RadiusServer_SendTimeout = 5000;
                 }

                 int _RadiusServer_ReceiveTimeout = 5000;
                 if (!int.TryParse(_base.get_Setting("RadiusServerReceiveTimeout", "5000"),out _RadiusServer_ReceiveTimeout))
                 {
                     _RadiusServer_ReceiveTimeout = 5000;
                 }
                    // RadiusServerTTL must fit a short, otherwise 50 is used.
                    short _RadiusServer_TTL = 50;
                    if (!short.TryParse(_base.get_Setting("RadiusServerTTL", "50"),out _RadiusServer_TTL))
                    {
                        _RadiusServer_TTL = 50;
                    }

                    // When true, an Access-Challenge counts as success and no challenge answer is
                    // sent.
                    bool _InterpretChallangeAsAllow = false;
                    if (!bool.TryParse(_base.get_Setting("InterpretChallangeAsAllow", "false"), out _InterpretChallangeAsAllow))
                    {
                        _InterpretChallangeAsAllow = false;
                    }


                        // TryParse leaves null in the out value when the setting is empty or not
                        // an IP literal. The NAS IP then falls back to the first address DNS
                        // returns for this machine's host name, or to loopback when there is none.
                        IPAddress _NasIP = IPAddress.Loopback;
                        if (!System.Net.IPAddress.TryParse(_RadiusNasIP, out _NasIP))
                        {
                            IPAddress[] addresses = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName());

                            // get paket with first ipaddress
                            if (addresses.Length > 0)
                                _NasIP = addresses[0];
                            else
                                _NasIP = IPAddress.Loopback;
                        }
                        try
                        {
                            // Case-insensitive match against the ServiceType enum names; the
                            // default setting yields Framed.
                            _ServiceType = (TORBELIO.Terminal.IdentityRadius.Attributes.ServiceType)Enum.Parse(typeof(TORBELIO.Terminal.IdentityRadius.Attributes.ServiceType), _RadiusServerServiceType, true);
                        }
                        catch (Exception ex)
                        {
                            // The ArgumentException is caught by the outer handler, so an invalid
                            // service type ends in ResultError.
                            throw new ArgumentException("The ServiceType: " + _RadiusServerServiceType + " is Not allowed.", "RadiusServerServiceType");
                        }







                        ///Radius Server Share Secret 
                        string _RadiusShareSecretKey;
                        // Empty when not configured; an empty secret is passed to Client as is.
                        _RadiusShareSecretKey = _base.get_Setting("RadiusServerSecret", "");

                        // A value starting with XENC_ is decrypted for use. A non-empty plain
                        // value is used as is for this call but written back to the setting in
                        // XENC_ form, so later calls take the first branch.
                        if(IsEnctrypted(_RadiusShareSecretKey))
                        {
                            // ValueEncoded strips the five-character XENC_ prefix and decrypts the
                            // rest through SetData; a corrupt value gives an empty secret rather
                            // than an exception.
                            _RadiusShareSecretKey = this.ValueEncoded(_RadiusShareSecretKey);
                        }
                        else if (!string.IsNullOrEmpty(_RadiusShareSecretKey))
                        {
                            // ValueDecode returns XENC_ followed by the Base64 output of GetData,
                            // which is the form the first branch recognises.
                            _base.set_Setting("RadiusServerSecret", "", this.ValueDecode(_RadiusShareSecretKey));
                        }
                       
                        /// Username Template
                        string _RadiusServerUsernameTemplate;
                        // {0} marks where the bare user name goes; placeholders such as %DOMAIN%
                        // are expanded as well.
                        _RadiusServerUsernameTemplate = _base.get_Setting("RadiusServerUsernameTemplate", "{0}");

                        /// DomainControl for UserName must send             
                        _UsedDomainName = _base.get_Setting("ValidationDomain", "");

                        string _RadiusAttributesFile = _base.get_Setting("RadiusServerAttributeFile", "");

                        /// check radius attribute file and send error when not exsits with path info
                        if (string.IsNullOrEmpty(_RadiusAttributesFile))
                        {
                            // Thrown into the outer catch, so a missing attribute file setting
                            // makes every attempt return ResultError.
                            throw new FileNotFoundException("The Radius Server Attribute File is empty.", _RadiusAttributesFile);
                        }


                        // A leading .\ is resolved against the common application data folder
                        // instead of the working directory. For example, .\attr.ini becomes
                        // <CommonApplicationData>\TORBELIO\IAM\bin\attr.ini.
                        if (_RadiusAttributesFile.StartsWith(".\\"))
                        {
                            _RadiusAttributesFile = _RadiusAttributesFile.Remove(0, 2).Insert(0, Path.Combine(
                                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"TORBELIO\IAM\bin\"));

                        }

                        // Relative paths without the .\ prefix are checked against the process
                        // working directory.
                        if (!File.Exists(_RadiusAttributesFile))
                        {
                            throw new FileNotFoundException("The Radius Server Attribute File was not found.", _RadiusAttributesFile);
                        }

                #endregion Radius Settings Load

                #region  logic objects

                string _username = Username;

                        if (Username.IndexOf(@"\") > -1)
                        {
                            string[] _temp = Username.Split(new char[] { '\\' }, 2);
                            if (_temp.Length == 2)
                            {
                                _username = _temp[1];
                                if (!string.IsNullOrEmpty(_temp[0]))
                                {
                                    _UsedDomainName = _temp[0];
                                }
                            }
                        }


                        /// check generate username temaplate string
                        if (string.IsNullOrEmpty(_RadiusServerUsernameTemplate))
                        {
                            // An empty template would drop the user name, so it falls back to the
                            // bare name.
                            _RadiusServerUsernameTemplate = "{0}";
                        }
                        /// Generate Values
                        transdata _TransData = new transdata()
                        {
                            Username = _username,
                            UsernameOrginal = Username,
                            Password = Password,
                            Domain = _UsedDomainName,
                            UserData = UserData,
                            NasIP = _NasIP.ToString(),
                            SessionKey = Session_ID.ToString("N"),
                            Token = Token, 
                           
                        };


                        // UsernameTemplate has no value yet at this point. Example: template
                        // {0}@%DOMAIN%, user alice and domain CORP make generatevalue return
                        // {0}@CORP. The replace then gives alice@CORP, which is stored as
                        // UsernameTemplate for the field templates below.
                        _RadiusServerUsernameTemplate = generatevalue(_RadiusServerUsernameTemplate, _TransData);
                        _username = _RadiusServerUsernameTemplate.Replace("{0}", _username);
                        _TransData.UsernameTemplate = _username;

                        IPAddress _RadiusIPAddress = IPAddress.Loopback;
                        // Accepts an IP literal or a host name. A host name uses the first DNS
                        // address, and an empty setting or a name with no addresses throws
                        // ArgumentException. Any DNS exception also reaches the outer catch and
                        // becomes ResultError.
                        if (!System.Net.IPAddress.TryParse(_RadiusServer, out _RadiusIPAddress))
                        {
                            if (!string.IsNullOrEmpty(_RadiusServer))
                            {
                                IPAddress[] addresses = System.Net.Dns.GetHostAddresses(_RadiusServer);

                                // get paket with first ipaddress
                                if (addresses.Length > 0)
                                {
                                    _RadiusIPAddress = addresses[0];
                                }
                                else
                                {
                                    throw new ArgumentException("Radius Server Host/IP can not resloved via DNS. Address/Host:" + _RadiusServer, "RadiusServer");
                                }
                            }
                            else
                            {
                                throw new ArgumentException("Radius Server Host/IP is Empty!", "RadiusServer");
                            }
                        } 
                #endregion logic objects
                if (_DoLog)
                {
                    LogError("[DEBUG] Starting Request Server: " + _RadiusIPAddress.ToString() + " Port: " + _RadiusServer_Port.ToString());
                }
                // A new Client is created on each attempt with the resolved address, the port and
                // the plain shared secret.
                TORBELIO.Terminal.IdentityRadius.Client client1 = new Client(_RadiusIPAddress, _RadiusServer_Port, _RadiusShareSecretKey);
                // Timeout and TTL settings are handed to the client unchanged.
                client1.SendTimeout = _RadiusServer_SendTimeout;
                client1.ReceiveTimeout = _RadiusServer_ReceiveTimeout;
                client1.Ttl = _RadiusServer_TTL;




                // With the default fields the user name is the templated name, for example
                // alice@CORP, and the password is the plain password.
                AccessRequest accessRequest = new AccessRequest(_NasIP.ToString(),
                _ServiceType,
                generatevalue(_RadiusServerUserField,  _TransData),
                generatevalue(_RadiusServerPasswordField, _TransData),
                client1);

                /// artibutes from config file
                foreach (Attribute attr in this.readattr(_RadiusAttributesFile, _TransData).Values)
                { 
                    // Configured attributes are appended after those the AccessRequest constructor
                    // adds, in the order readattr keyed them.
                    accessRequest.Packet.Attributes.Add(attr);                   
                }

                if (_DoLog)
                {
                    LogError("[DEBUG] Starting Request");
                    LogError("[DEBUG] Request Packet Type:" + accessRequest.Packet.PacketType.ToString());
                    LogError("[DEBUG] Request Packet Attributes Count:" + accessRequest.Packet.Attributes.Count.ToString());
                    foreach (Attribute item in accessRequest.Packet.Attributes)
                    {
                        LogError("     [DEBUG] Request Packet  Attribute Type:" + item.AttributeType.ToString() + " Value:" + item.ToString());
                    }
                }

                // A null response, or one without a packet, leaves retValue at ResultError.
                Response response1 = client1.Send(accessRequest, true);

                LogError("[DEBUG] End Request");

                if (response1 != null && response1.Packet != null)
                {
                    if (_DoLog)
                    {
                        // for debug
                        LogError("[DEBUG] Radius Response Packet Type:" + response1.Packet.PacketType.ToString());
                        LogError("[DEBUG] Radius Response Packet Attributes Count:" + response1.Packet.Attributes.Count.ToString());
                        foreach (Attribute item in response1.Packet.Attributes)
                        {
                            LogError("     [DEBUG] Radius Response Packet     Attribute Type:" + item.AttributeType.ToString() + " Value:" + item.ToString());
                        }
                    }
                    // Access-Accept succeeds at once and Access-Challenge takes the branch below;
                    // every other packet type, such as Access-Reject, gives ResultFail.
                    if (response1.Packet.PacketType == PacketType.AccessAccept)
                    {
                        retValue = IdentyRetrunvals.ResultSuccessful;
                    }
                    else if (response1.Packet.PacketType == PacketType.AccessChallenge)
                    {
                        if (_InterpretChallangeAsAllow == true)
                        {
                            retValue = IdentyRetrunvals.ResultSuccessful;
                        }
                        else
                        {

                            // The challenge answer reuses the user field and sends the challenge
                            // field (by default %TOKEN%) in the password position. From
                            // ValidateUser the token is empty, so a real answer depends on the
                            // token that RadiusToken.ValidateToken passes in.
                            AccessRequest AccessRequest_Challange = new AccessRequest(_NasIP.ToString(),
                            _ServiceType,
                            generatevalue(_RadiusServerUserField, _TransData),
                            generatevalue(_RadiusServerChallengeField, _TransData), client1);


                            // Copying the State attribute ties this request to the server's
                            // challenge; when the reply has no State, the request is sent without
                            // it.
                            Attribute _StateAttribute = response1.Packet.GetAttribute(AttributeType.State);
                            if (_StateAttribute != null)
                            {
                                AccessRequest_Challange.Packet.Attributes.Add(_StateAttribute);
                            }

                            if(_DoLog)
                            {
                                LogError("[DEBUG] Starting Challenge Request");
                                LogError("[DEBUG] Challenge Request Packet Type:" + AccessRequest_Challange.Packet.PacketType.ToString());
                                LogError("[DEBUG] Challenge Request Packet Attributes Count:" + AccessRequest_Challange.Packet.Attributes.Count.ToString());
                                foreach (Attribute item in AccessRequest_Challange.Packet.Attributes)
                                {
                                    LogError("     [DEBUG] Challenge Request Packet  Attribute Type:" + item.AttributeType.ToString() + " Value:" + item.ToString());
                                }
                            }
                            Response ChallengeResponse = client1.Send(AccessRequest_Challange, true);                          

                            LogError("[DEBUG] End Challenge Request");

                            // Any reply other than Access-Accept fails. No reply leaves
                            // ResultError, so the retry loop starts again from the first request.
                            if (ChallengeResponse != null && ChallengeResponse.Packet != null)
                            {
                                if (ChallengeResponse.Packet.PacketType == PacketType.AccessAccept)
                                {
                                    retValue = IdentyRetrunvals.ResultSuccessful;
                                }
                                else
                                {
                                    retValue = IdentyRetrunvals.ResultFail;
                                }
                            }
                            else
                            {
                                LogError("!! Warning: Challenge Response Result was empty");
                            }
                        }
                       
                    }
                    else
                    {
                        retValue = IdentyRetrunvals.ResultFail;
                    }
                    // Logs the first response again after the result is decided, so with debug on
                    // it appears twice.
                    if (_DoLog)
                    {
                        LogError("[DEBUG] Response Packet Type:" + response1.Packet.PacketType.ToString());
                        LogError("[DEBUG] Response Packet Attributes Count:" + response1.Packet.Attributes.Count.ToString());
                        foreach (Attribute item in response1.Packet.Attributes)
                        {
                            LogError("     [DEBUG] Response Packet     Attribute Type:" + item.AttributeType.ToString() + " Value:" + item.ToString());
                        }
                    }

                }
                else
                {
                    LogError("!! Warning: Response Result was empty");
                }


            }/// try end
            catch (Exception ex)
            {
                // Every exception from settings, DNS, files or the client ends here, so callers
                // receive only a return value.
                retValue = IdentyRetrunvals.ResultError;
                LogError(ex.ToString());
            }

            ///Return
            return retValue;
        }

        /// <summary>
        /// Builds the extra request attributes from the INI file. Section Attributes holds count
        /// and, for each i from 1 to count, AttributeType_i, AttributeDataType_i and
        /// AttributeValue_i. Entries that are unknown or fail to convert are logged and skipped.
        /// Keys are Count+1, so the list stays dense: with count 3 and entry 2 failing, keys 1 and
        /// 2 hold entries 1 and 3. A missing file, failed load or non-numeric count gives an empty
        /// list.
        /// </summary>
        private SortedList<int, TORBELIO.Terminal.IdentityRadius.Attributes.Attribute> readattr(string filename, transdata datatrans)
        {
            SortedList<int, TORBELIO.Terminal.IdentityRadius.Attributes.Attribute> _returns = new SortedList<int, TORBELIO.Terminal.IdentityRadius.Attributes.Attribute>();
            if (File.Exists(filename))
            {
                IniData _attr = IniData.Load(filename);

                if (_attr != null)
                {

                    int _cnt = 0;
                    // A missing count reads as 0, and a negative count skips the loop.
                    if (int.TryParse(_attr.Sections["Attributes"]["count", "0"], out _cnt))
                    {

                        string _datatype = "";
                        for (int i = 1; i <= _cnt; i++)
                        {
                            string _attrtype = _attr.Sections["Attributes"]["AttributeType_" + i.ToString(), ""];
                            if (!string.IsNullOrEmpty(_attrtype))
                            {
                                // The type name is matched case-insensitively through ToLower.
                                switch (_attrtype.ToLower())
                                {
                                    #region attribute integer
                                    // Integer entries are accepted but add no attribute.
                                    case "integer":
                                        break;
                                    #endregion attribute integer
                                    #region attribute string
                                    case "string":
                                        // For string entries, AttributeDataType_i names the RADIUS
                                        // attribute as an AttributeType enum name in any case.
                                        // AttributeValue_i is its text after placeholder
                                        // substitution; for example, %NASIP% becomes the NAS
                                        // address.
                                        _datatype = _attr.Sections["Attributes"]["AttributeDataType_" + i.ToString(), ""];
                                        if (!string.IsNullOrEmpty(_datatype))
                                        {
                                            try
                                            {
                                                AttributeType _attrt = (AttributeType)Enum.Parse(typeof(AttributeType), _datatype, true);
                                                _datatype = generatevalue(_attr.Sections["Attributes"]["AttributeValue_" + i.ToString(), ""], datatrans);

                                                _returns.Add(_returns.Count + 1, new StringAttribute(_attrt, _datatype));
                                            }
                                            catch (Exception ex)
                                            {

                                                this.LogError("!! Warning: Attribute String No: " + i.ToString() + " AttributeDataType is unkown: " + _datatype);
                                            }
                                        }
                                        else
                                        {
                                            this.LogError("!! Warning: Attribute String No: " + i.ToString() + " has not AttributeDataType");

                                        }
                                        break;
                                    #endregion attribute string
                                    #region attribute nasporttype
                                    case "nasporttype":
                                        // NAS-Port-Type needs no data type: AttributeValue_i
                                        // itself must name a NasPortType member, and no
                                        // placeholders are expanded.
                                        _datatype = _attr.Sections["Attributes"]["AttributeValue_" + i.ToString(), ""];
                                        if (!string.IsNullOrEmpty(_datatype))
                                        {
                                            try
                                            {
                                                NasPortType _attrt = (NasPortType)Enum.Parse(typeof(NasPortType), _datatype, true);
                                                _returns.Add(_returns.Count + 1, new NasPortTypeAttribute(_attrt));
                                            }
                                            catch (Exception ex)
                                            {

                                                this.LogError("!! Warning: Attribute NasPortType No: " + i.ToString() + " Attributevalue is unkown: " + _datatype);
                                            }
                                        }
                                        else
                                        {
                                            this.LogError("!! Warning: Attribute NasPortType No: " + i.ToString() + " has not Attributevalue");

                                        }
                                        break;
                                    #endregion attribute nasporttype
                                    #region attribute ipaddress
                                    case "ipaddress":
                                        // Same layout as string entries, but the substituted value
                                        // goes to IpAddressAttribute; any exception from parsing
                                        // or construction is logged and the entry skipped.
                                        _datatype = _attr.Sections["Attributes"]["AttributeDataType_" + i.ToString(), ""];
                                        if (!string.IsNullOrEmpty(_datatype))
                                        {
                                            try
                                            {
                                                AttributeType _attrt = (AttributeType)Enum.Parse(typeof(AttributeType), _datatype, true);
                                                _datatype = generatevalue(_attr.Sections["Attributes"]["AttributeValue_" + i.ToString(), ""], datatrans);

                                                _returns.Add(_returns.Count + 1, new IpAddressAttribute(_attrt, _datatype));
                                            }
                                            catch (Exception ex)
                                            {

                                                this.LogError("!! Warning: Attribute IpAddress No: " + i.ToString() + " AttributeDataType is unkown: " + _datatype);
                                            }
                                        }
                                        else
                                        {
                                            this.LogError("!! Warning: Attribute IpAddress No: " + i.ToString() + " has not AttributeDataType");

                                        }
                                        break;
                                    #endregion attribute ipaddress
                                    default:
                                        // Unknown types are skipped with a warning rather than
                                        // failing the request.
                                        this.LogError("!! Warning: Unkown Attribute Type: " + _attrtype);
                                        break;
                                }
                            }
                        }


                    }



                }
            }

            return _returns;
        }

        /// <summary>
        /// Expands the valkeys placeholders case-insensitively using the per-call transdata. Null
        /// or empty values, values of at most two characters and values without % come back
        /// unchanged. Each keyword found is replaced everywhere through an escaped regex with a
        /// MatchEvaluator, so $ or \ in a password is inserted literally. Example:
        /// %username%@%DOMAIN% with user alice and domain CORP becomes alice@CORP.
        /// </summary>
        private string generatevalue(string value, transdata data)
        {
            string retvalue = value;
            if (!string.IsNullOrEmpty(value))
            {
                if (value.Length > 2)
                {
                  

                    string computername = "";
                    if (value.Contains("%"))
                    {
                        foreach (string item in this.valkeys)
                        {
                            // Reset for each keyword so the previous keyword's value is never
                            // reused.
                            computername = "";
                            if (retvalue.IndexOf(item, 0, StringComparison.InvariantCultureIgnoreCase) > -1)
                            {
                                switch (item.ToUpper())
                                {

                                    
                      
                                    case "%COMPUTERNAME%":
                                        computername = (Environment.MachineName);
                                        break;
                                    case "%SESSIONID%":
                                        computername = (data.SessionKey);
                                        break;
                                    case "%NASIP%":
                                        computername = (data.NasIP);
                                        break;
                                    case "%DOMAIN%":
                                        computername = (data.Domain);
                                        break;
                                    case "%USERDATA%":
                                        computername = (data.UserData);
                                        break;
                                    case "%USERNAME%":
                                        computername = (data.Username);
                                        break;
                                    case "%USERNAMEREQUEST%":
                                       computername = (data.UsernameOrginal);
                                        break;
                                    case "%USERNAMETEMPLATE%":
                                        computername = (data.UsernameTemplate);
                                        break;
                                    case "%PASSWORD%":
                                      computername = (data.Password);
                                        break;
                                    case "%TOKEN%":
                                      computername = (data.Token);
                                        break;
                                    case "%CLIENTIP%":

                                        // %CLIENTIP% resolves this machine's host name on every
                                        // use and takes its first address, or loopback when none
                                        // is returned.
                                        IPAddress[] addresses = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName());

                                        // get paket with first ipaddress                                
                                        if (addresses.Length > 0)
                                            computername = (addresses[0].ToString());
                                        else
                                            computername = (IPAddress.Loopback.ToString());
                                        break;

                                    // Not reached while every valkeys entry has a case above; a
                                    // keyword added only to valkeys would get this warning and be
                                    // replaced with an empty string.
                                    default:
                                        this.LogError("!! Warning: Unkown Keyword: " + value);
                                        break;
                                }
                                // Replaced in any case, as it was found.
                                retvalue = System.Text.RegularExpressions.Regex.Replace(retvalue, System.Text.RegularExpressions.Regex.Escape(item), m => computername, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                            }
                        }
                    }

                }
            }
            return retvalue;
        }


        /// <summary>
        /// Per-call values behind the placeholders. Being a struct, it is copied into
        /// generatevalue, which cannot change the caller's data. UsernameTemplate is filled only
        /// after the user name template has been expanded.
        /// </summary>
        struct transdata
        {
            public string SessionKey;
            public string NasIP;
            public string UsernameOrginal;
            public string Username;
            public string UsernameTemplate;
            public string Domain;
            public string UserData;
            public string Password;
            public string Token;
        }
        #endregion /internal Methods


        #region Implementierung von ITerminal -> ITerminalIdenty
        /// <summary>
        /// Init the Terminal funktions
        /// </summary>
        /// <param name="Ibase">IIdenty Base obj</param>
        /// <param name="DB">The database handler</param>
        /// <returns>returns true if the init are succesful</returns>
        public bool Init(IIdentyBase Ibase, ITerminalDBHandler DB)
        {
            // The temp folder is the log location until a LogPath setting replaces it, so errors
            // during Init can still be logged.
            _LogPath = Path.GetTempPath();
            try
            {
                _base = Ibase;
                // With a null Ibase, Init still reports true, but every later validation fails
                // with ResultError when it reads settings.
                if (_base != null)
                {
                    if (!bool.TryParse(_base.get_Setting("DebugMode", "False"), out _DoLog))
                    {
                        _DoLog = false;
                        LogError("Debugmode error Parameter");
                    }
                    if (!string.IsNullOrEmpty(_base.get_Setting("LogPath", "")))
                    {
                        _LogPath = _base.get_Setting("LogPath", "");
                    }
                    if (_DoLog)
                    {
                        LogError("Debugmode Starts");
                    }
                    // A missing setting means no retries; values above 10 are capped at 10.
                    if (!int.TryParse(_base.get_Setting("RadiusRetryCount", "0"), out retryauth))
                    {
                        _DoLog = false;
                        LogError("RadiusRetryCount error Parameter");
                    }
                    else
                    {
                        if (retryauth > 10)
                        {
                            retryauth = 10;
                        }
                    }

                  // The current value, 500, serves as the default, and a parsed value below 10 is
                  // raised to 10 ms.
                  if (!int.TryParse(_base.get_Setting("RadiusRetryWaitTime", retrywaittime.ToString()), out retrywaittime))
                    {
                        _DoLog = false;
                        LogError("RadiusRetryWaitTime error Parameter");
                    }
                    else
                    {
                        if (retrywaittime < 10)
                        {
                            retrywaittime = 10;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // Init reports false only when an exception escapes; parse problems are only
                // logged.
                LogError(ex.ToString());
                return false;
            }

            return true;
        }




        private string _UsedDomainName = "";
        /// <summary>
        /// is the real ValidationDomain
        /// </summary>
        public string UsedDomainName
        {
            get { return _UsedDomainName; }
        }

        /// <summary>
        /// Milliseconds slept between retries; Init raises configured values below 10 to 10.
        /// </summary>
        internal int retrywaittime = 500;
        /// <summary>
        /// return 0
        /// </summary>
        public int CurrentUserID
        {
            get { return 0; }
        }

        /// <summary>
        /// no function implementation
        /// </summary>
        /// <param name="UserProperty"></param>
        /// <param name="UserID"></param>
        /// <param name="UserData"></param>
        public void UserLogoff(ITerminalUserProperty UserProperty, int UserID, string UserData)
        {
        }
        /// <summary>
        /// no function implementation
        /// </summary>
        public void UserLogon(ITerminalUserProperty UserProperty, int UserID, string UserData)
        {
        }
        /// <summary>
        /// no function implementation
        /// </summary>
        public void UserSessionEnds(ITerminalUserProperty UserProperty, int UserID, int AccessListID, string UserData)
        {

        }
        /// <summary>
        /// no function implementation
        /// </summary>
        public void UserSessionStarts(ITerminalUserProperty UserProperty, int UserID, int AccessListID, string UserData)
        {

        }
        #endregion Implementierung von ITerminal -> ITerminalIdenty

        #region Membervariablen
        /// <summary>
        /// Number of attempts on the retry path; 0 means a single attempt without retry, and Init
        /// caps it at 10.
        /// </summary>
        internal int retryauth = 0;

        /// <summary>
        /// Logpath for log erros
        /// </summary>
        internal string _LogPath = "";
        /// <summary>
        /// Logfilename for log erors
        /// </summary>
        internal string Errlogfile = "TORBELIO.Terminal.IdentityRadius.log";

        /// <summary>
        /// Controls only the [DEBUG] lines; warnings and exceptions are logged regardless.
        /// </summary>
        internal bool _DoLog = false;

        /// <summary>
        /// Placeholders recognised by generatevalue, tried in this order; each needs a matching
        /// case in its switch.
        /// </summary>
        private string[] valkeys = new string[] {"%COMPUTERNAME%", "%SESSIONID%", "%NASIP%",
        "%DOMAIN%", "%USERDATA%", "%USERNAME%", "%USERNAMETEMPLATE%", "%USERNAMEREQUEST%", "%PASSWORD%", "%CLIENTIP%", "%TOKEN%"
        };
        #endregion

        #region System-Methoden
        /// <summary>
        /// Write Error log into the syslog
        /// </summary>
        /// <param name="ErrorText">Error Text</param>
        private void LogError(string ErrorText)
        {
            // Logging failures, such as an unwritable folder, are swallowed so they never change a
            // validation result.
            try
            {
                // DateTime.Now is formatted with the current culture.
                string msg = string.Format("[{0}] {1}", DateTime.Now, ErrorText);
                System.Diagnostics.Trace.WriteLine(msg);
                System.IO.File.AppendAllText(System.IO.Path.Combine(_LogPath, Errlogfile), msg + Environment.NewLine);
            }
            catch (Exception)
            {
            }
        }
        #endregion System-Methodenv


        #region Codec Methods
        /// <summary>
        /// Encode
        /// </summary>
        /// <param name="strText"></param>
        /// <returns></returns>
        private string GetData(string strText)
        {
            // Encrypts UTF-8 text with DES using the two fixed 8-byte arrays here and returns
            // Base64. Null or empty input, or any failure, gives an empty string, and SetData
            // reverses the process with the same arrays.
            byte[] key = { 0x11, 0x22, 0x33, 0x44, 0x55, 0x66, 0x77, 0x88 };

            if (!string.IsNullOrEmpty(strText))
            {
                try
                {
                    byte[] _IV = { 0x88, 0x77, 0x66, 0x55, 0x44, 0x33, 0x22, 0x11 };

                    byte[] bytes = System.Text.UTF8Encoding.UTF8.GetBytes(strText);
                    if (bytes.Length != 0)
                    {
                        var cryptic = new DESCryptoServiceProvider();

                        using (var ms = new MemoryStream())
                        {
                            // The arrays are passed in the same order as in SetData, which lets
                            // SetData decrypt this output.
                            var cs = new CryptoStream(ms, cryptic.CreateEncryptor(_IV, key),
                                                      CryptoStreamMode.Write);
                            cs.Write(bytes, 0, bytes.Length);
                            // FlushFinalBlock writes the padded last block; without it ms would
                            // lack the final bytes.
                            cs.FlushFinalBlock();

                            return Convert.ToBase64String(ms.ToArray());
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            return "";
        }

        private string ValueDecode(string value)
        {
            if (!string.IsNullOrEmpty(value))
            {
               // A plain secret becomes XENC_ followed by Base64 text. An encryption failure still
               // yields XENC_ alone, which later decrypts to an empty secret.
               return "XENC_" + GetData(value);
                
            }
            return value;

        }

        private string ValueEncoded(string value)
        {
            if (!string.IsNullOrEmpty(value))
            {
                // Values without the prefix are returned unchanged.
                if (value.StartsWith("XENC_", StringComparison.InvariantCulture))
                {
                   return this.SetData(value.Substring(5));
                    
                }
                
            }
            return value;
        }

        private bool IsEnctrypted(string value)
        {
            if (!string.IsNullOrEmpty(value))
            {
                // The prefix test is case-sensitive, so xenc_ counts as plain text.
                if (value.StartsWith("XENC_", StringComparison.InvariantCulture))
                {
                  return true;

                }

            }
            return false;
        }

        /// <summary>
        /// Decode the Encoding Data
        /// </summary>
        /// <param name="strText">encdata</param>
        /// <returns>decodedata</returns>
        private string SetData(string strText)
        {
            byte[] key = { 0x11, 0x22, 0x33, 0x44, 0x55, 0x66, 0x77, 0x88 };

            if (!string.IsNullOrEmpty(strText))
            {
                try
                {
                    byte[] _IV = { 0x88, 0x77, 0x66, 0x55, 0x44, 0x33, 0x22, 0x11 };
                    // Invalid Base64 throws here and is caught, giving an empty string.
                    byte[] bytes = Convert.FromBase64String(strText);

                    if (bytes.Length != 0)
                    {

                        var cryptic = new DESCryptoServiceProvider();

                        using (var ms = new MemoryStream())
                        {
                            var cs = new CryptoStream(ms, cryptic.CreateDecryptor(_IV, key),
                                                      CryptoStreamMode.Write);
                            cs.Write(bytes, 0, bytes.Length);
                            // A wrong key or damaged data typically fails padding removal here,
                            // which the catch turns into an empty result.
                            cs.FlushFinalBlock();

                            return System.Text.UTF8Encoding.UTF8.GetString(ms.ToArray());
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            return "";
        }
        #endregion Codec Methods


        public IdentyRetrunvals ChangeUserPassword(ITerminalUserProperty UserProperty, string Username, string OldPassword, string Password, string UserData)
        {
            // Password changes are not offered; SupportsPasswordChanged reports false to match.
            return IdentyRetrunvals.NotSupported;
        }

        public IdentyAdminControl GetWebAdminControl()
        {
            // No web controls are provided; callers receive null.
            return null;
        }

        public IdentyWebControl GetWebControl()
        {
            return null;
        }


        public bool SupportsPasswordChanged
        {
            get
            {
                return false;
            }
        }
    }
}
