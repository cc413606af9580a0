/*
 * Wraps each server operation as a method that serializes its arguments to a JSON string with
 * Newtonsoft and posts it through CallAPI; the endpoint string picks the operation and a typed
 * response comes back. The class holds no state, so the token, session key and message token from
 * earlier calls are passed in by the caller each time. SendMessage and SaveMessage encrypt the
 * subject and attachments with the key from the MessageInitResponse of InitMessage, so InitMessage
 * must run first. The validation methods decrypt server-supplied values with the session key and
 * post the plaintext back. GetMessage decrypts the subject, nested encrypted objects and
 * attachments, then fills empty metadata from their XML and JSON content.
 */
namespace SOLMELIN.beA
{
    using global::Org.BouncyCastle.Crypto.Engines;
    using global::Org.BouncyCastle.Crypto.Modes;
    using global::Org.BouncyCastle.Crypto.Parameters;
    using Newtonsoft.Json;
    using RestSharp;
    using SOLMELIN.beA;
    using SOLMELIN.beAAPI;
    using SOLMELIN.beAAPI.Classes;
    using NorteVo;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml;

    /// <summary>
    /// Has no fields; every method works only from its arguments, and the endpoint methods differ
    /// mainly in the endpoint string, the keys of the JSON body and the type the response is read
    /// into.
    /// </summary>
    public class beAApi
    {
        /// <summary>
        /// Single funnel for every request in this class, so every endpoint here is sent with
        /// Method.Post, and the bexIdent and the already built JSON string are handed on unchanged
        /// together with the caller's RestClient.
        /// </summary>
        public T CallAPI<T>(RestClient client, string endpoint, string bexIdent, string json)
        {
            // A new beAClient is made on each call and dropped afterwards; nothing from one
            // request carries over to the next through this object.
            beAClient _client = new beAClient();
            return _client.APIExecute<T>(client, Method.Post, endpoint, bexIdent, json);
        }

        //bea_connectivity
        public BexVersion ConnectivityTest(RestClient client, string bexIdent)
        {
            // The body is an empty string rather than a JSON object, so this request carries no
            // parameters and needs no token, which lets it run before any login step.
            string json = "";
            string endpoint = "bex_version";
            return CallAPI<BexVersion>(client, endpoint, bexIdent, json);
        }

        //bea_login_step1
        public LoginStep1Response TestLoginStep1(RestClient client, string bexIdent, string thumbprintInByte)
        {
            // Unlike LoginStep1, which posts the same endpoint, the body here is not wrapped in a
            // JSON object; it is whatever string CryptoUtil.AsciiToByte returns for the given
            // thumbprint.
            string checkhash = CryptoUtil.AsciiToByte(thumbprintInByte);
            string endpoint = "bea_login_step1";
            return CallAPI<LoginStep1Response>(client, endpoint, bexIdent, checkhash);
        }

        //bea_login_step1
        public LoginStep1Response LoginStep1(RestClient client, string bexIdent, string thumbprint)
        {
            // The anonymous type's property name becomes the JSON key, so the body is
            // {"thumbprint":"..."}; renaming the C# property would change what the server
            // receives.
            string json = JsonConvert.SerializeObject(new { thumbprint = thumbprint });
            string endpoint = "bea_login_step1";
            return CallAPI<LoginStep1Response>(client, endpoint, bexIdent, json);
        }

        //bea_login_step2
        public LoginStep2Response LoginStep2(RestClient client, string bexIdent, LoginStep2Request loginrequest)
        {
            // The whole request object is serialized, so the JSON keys follow LoginStep2Request's
            // own members rather than a hand-picked set as in the other methods.
            string json = JsonConvert.SerializeObject(loginrequest);
            string endpoint = "bea_login_step2";
            return CallAPI<LoginStep2Response>(client, endpoint, bexIdent, json);
        }

        //bea_login_step3
        public LoginStep3Response LoginStep3(RestClient client, string bexIdent, string tokenValid, string validKey)
        {
            // With tokenValid "t" and validKey "k" the body is {"tokenValid":"t","validKey":"k"};
            // a null argument still produces its key with a JSON null, since no NullValueHandling
            // setting is given here.
            string json = JsonConvert.SerializeObject(new { tokenValid = tokenValid, validKey = validKey });
            string endpoint = "bea_login_step3";
            return CallAPI<LoginStep3Response>(client, endpoint, bexIdent, json);
        }

        //bea_logout
        public BasicResponse Logout(RestClient client, string bexIdent, string token)
        {
            // Sends only the session token; the same single-key body shape is reused by
            // CheckSession, GetPostboxes, GetIdentity, GetAccessRights, GetAddressBook and
            // GetGerichtCodes.
            string json = JsonConvert.SerializeObject(new { token = token });
            string endpoint = "bea_logout";
            return CallAPI<BasicResponse>(client, endpoint, bexIdent, json);
        }

        //bea_check_session
        public BasicResponse CheckSession(RestClient client, string bexIdent, string token)
        {
            string json = JsonConvert.SerializeObject(new { token = token });
            string endpoint = "bea_check_session";
            return CallAPI<BasicResponse>(client, endpoint, bexIdent, json);
        }

        //bea_add_folder
        public beA_folder AddFolder(RestClient client, string bexIdent, string token, string parentFolderId, string newFolderName)
        {
            // The parent folder id and the new name travel next to the token in one flat JSON
            // object; the created folder is returned as a beA_folder.
            string json = JsonConvert.SerializeObject(new { token = token, parentFolderId = parentFolderId, newFolderName = newFolderName });
            string endpoint = "bea_add_folder";
            return CallAPI<beA_folder>(client, endpoint, bexIdent, json);
        }

        //bea_get_postboxes
        public GetPostboxesResponse GetPostboxes(RestClient client, string bexIdent, string token)
        {
            string json = JsonConvert.SerializeObject(new { token = token });
            string endpoint = "bea_get_postboxes";
            return CallAPI<GetPostboxesResponse>(client, endpoint, bexIdent, json);
        }

        //bea_get_folderstructure
        public beA_postbox GetFolderStructure(RestClient client, string bexIdent, string token, string postboxSafeId)
        {
            // The postbox is chosen by its safe id, and the answer is read as a beA_postbox
            // holding that postbox's folder structure.
            string json = JsonConvert.SerializeObject(new { token = token, postboxSafeId = postboxSafeId });
            string endpoint = "bea_get_folderstructure";
            return CallAPI<beA_postbox>(client, endpoint, bexIdent, json);
        }

        //bea_get_folderoverview
        public GetFolderOverviewResponse GetFolderOverview(RestClient client, string bexIdent, string token, string folderId)
        {
            // The response holds the token and the message list that DecryptFolderOverview takes
            // as input.
            string json = JsonConvert.SerializeObject(new { token = token, folderId = folderId });
            string endpoint = "bea_get_folderoverview";
            return CallAPI<GetFolderOverviewResponse>(client, endpoint, bexIdent, json);
        }

        //Decrypt/Encrypt
        public GetFolderOverviewResponseDecrypted DecryptFolderOverview(GetFolderOverviewResponse folderOverview_res, string sessionKey)
        {
            GetFolderOverviewResponseDecrypted folderOverview_dec = new GetFolderOverviewResponseDecrypted();

            // An empty session key makes the method return null before any copying; otherwise a
            // new result object is built from the overview passed in, which is not changed.
            if (sessionKey == "")
            {
                return null;
            }

            // The token is carried over and a fresh message list is created, so the result never
            // shares its list with the input object.
            folderOverview_dec.token = folderOverview_res.token;
            folderOverview_dec.messages = new List<beA_messages_dec>();
            // Messages are copied one by one in their original order, field for field, into new
            // beA_messages_dec objects; any field not listed below is left at its default in the
            // copy.
            foreach (var message in folderOverview_res.messages)
            {
                beA_messages_dec message_dec = new beA_messages_dec();

                message_dec.addressees = message.addressees;
                message_dec.attachments = message.attachments;
                message_dec.checkRequired = message.checkRequired;
                message_dec.confidential = message.confidential;
                message_dec.deletion = message.deletion;
                message_dec.egvpStatus = message.egvpStatus;
                message_dec.exported = message.exported;
                message_dec.folderId = message.folderId;
                message_dec.messageId = message.messageId;
                message_dec.osciSubjectType = message.osciSubjectType;
                message_dec.received = message.received;
                message_dec.referenceNumber = message.referenceNumber;
                message_dec.referenceNumberJustice = message.referenceNumberJustice;
                message_dec.sender = message.sender;
                message_dec.sent = message.sent;
                message_dec.symEncAlgorithm = message.symEncAlgorithm;
                message_dec.urgent = message.urgent;
                message_dec.zugegangen = message.zugegangen;
                folderOverview_dec.messages.Add(message_dec);
            }

            return folderOverview_dec;
        }

        //bea_get_identitydata
        public beA_identity GetIdentity(RestClient client, string bexIdent, string token)
        {
            string json = JsonConvert.SerializeObject(new { token = token });
            string endpoint = "bea_get_identitydata";
            return CallAPI<beA_identity>(client, endpoint, bexIdent, json);
        }

        //bea_get_accessrights
        public string GetAccessRights(RestClient client, string bexIdent, string token)
        {
            // The type argument is string, so the caller gets whatever APIExecute yields for a
            // string result instead of a typed object.
            string json = JsonConvert.SerializeObject(new { token = token });
            string endpoint = "bea_get_accessrights";
            return CallAPI<string>(client, endpoint, bexIdent, json);
        }

        //bea_get_addressbook
        public beA_addressBook GetAddressBook(RestClient client, string bexIdent, string token)
        {
            string json = JsonConvert.SerializeObject(new { token = token });
            string endpoint = "bea_get_addressbook";
            return CallAPI<beA_addressBook>(client, endpoint, bexIdent, json);
        }

        //bea_search
        public SearchResponse Search(RestClient client, string bexIdent, SearchRequest searchParms)
        {
            // Only these twelve members of SearchRequest are copied into the anonymous object, so
            // only they become keys of the search body; any other member of the request is not
            // sent.
            string json = JsonConvert.SerializeObject(
                new
                {
                    token = searchParms.token,
                    identitySafeId = searchParms.identitySafeId,
                    identityStatus = searchParms.identityStatus,
                    identityType = searchParms.identityType,
                    identityUsername = searchParms.identityUsername,
                    identityFirstname = searchParms.identityFirstname,
                    identitySurname = searchParms.identitySurname,
                    identityPostalcode = searchParms.identityPostalcode,
                    identityCity = searchParms.identityCity,
                    identityChamberType = searchParms.identityChamberType,
                    identityChamberMembershipId = searchParms.identityChamberMembershipId,
                    identityOfficeName = searchParms.identityOfficeName
                }
            );
            string endpoint = "bea_search";
            return CallAPI<SearchResponse>(client, endpoint, bexIdent, json);
        }

        //bea_init_message
        public MessageInitResponse InitMessage(RestClient client, string bexIdent, string token, string postboxSafeId, Messageinfo messageInfo, string sessionKey)
        {
            // The Messageinfo object is nested under the messageInfo key; the returned
            // MessageInitResponse supplies the key.value and messageToken that SendMessage and
            // SaveMessage need afterwards.
            string json = JsonConvert.SerializeObject(new { token = token, postboxSafeId = postboxSafeId, messageInfo = messageInfo });
            string endpoint = "bea_init_message";
            return CallAPI<MessageInitResponse>(client, endpoint, bexIdent, json);
        }

        //bea_cleanup_message
        public BasicResponse CleanupMessage(RestClient client, string bexIdent, string messageToken)
        {
            // Keyed by the message token from InitMessage instead of the session token, so it
            // targets one prepared message rather than the session.
            string json = JsonConvert.SerializeObject(new { messageToken = messageToken });
            string endpoint = "bea_cleanup_message";
            return CallAPI<BasicResponse>(client, endpoint, bexIdent, json);
        }

        
        //bea_move_messagetofolder
        public BasicResponse MoveMessageToFolder(RestClient client, string bexIdent, string token, string folderId, string messageId)
        {
            // Moves one message, named by messageId, into the folder named by folderId within the
            // session given by the token.
            string json = JsonConvert.SerializeObject(new { token = token, folderId = folderId, messageId = messageId });
            string endpoint = "bea_move_messagetofolder";
            return CallAPI<BasicResponse>(client, endpoint, bexIdent, json);
        }

        //bea_restore_messagefromtrash
        public BasicResponse RestoreMessageFromTrash(RestClient client, string bexIdent, string token, string messageId)
        {
            // Needs only the token and the message id; no target folder is passed.
            string json = JsonConvert.SerializeObject(new { token = token, messageId = messageId });
            string endpoint = "bea_restore_messagefromtrash";
            return CallAPI<BasicResponse>(client, endpoint, bexIdent, json);
        }

        //bea_send_message

        /// <summary>
        /// Send the message request to the beAServer
        /// </summary>
        /// <param name="client"></param>
        /// <param name="bexIdent"></param>
        /// <param name="messageinfo"></param>
        /// <param name="attachments"></param>
        /// <param name="response"></param>
        /// <returns></returns>
        public SendMessageResponse SendMessage(RestClient client,
            string bexIdent,
            Messageinfo messageinfo,
            List<attachment> attachments,
            MessageInitResponse response)
        {

            //make sure no XML characters are included
            messageinfo.betreff = messageinfo.betreff
                            .Replace("&", "&amp;")
                            .Replace("<", "&lt;")
                            .Replace(">", "&gt;");

            //nonce,tag,encrypted
            encrypted_data data = new encrypted_data();
            // The subject and each attachment name are escaped with "&" first, then "<" and ">";
            // that order matters, since "A<B & C" becomes "A&lt;B &amp; C", while escaping "&"
            // last would turn the new "&lt;" into "&amp;lt;".
            data.encSubject = new encSubject();
            // The message key from InitMessage is Base64-decoded once and used for the subject and
            // every attachment; a value that is not valid Base64 throws a FormatException before
            // anything is sent.
            byte[] encKey = Convert.FromBase64String(response.key.value);

            //encrypt Subject
            (byte[], byte[], byte[]) _encSubject = CryptoUtil.EncryptWithBouncyCastle(messageinfo.betreff, encKey);
            // The returned tuple is read as ciphertext, IV and tag in that order, each stored as
            // Base64 next to the Base64 key.
            data.encSubject.data = Convert.ToBase64String(_encSubject.Item1);
            data.encSubject.iv = Convert.ToBase64String(_encSubject.Item2);
            data.encSubject.tag = Convert.ToBase64String(_encSubject.Item3);
            data.encSubject.key = Convert.ToBase64String(encKey);

            // The attachment objects from the caller's list are changed in place and added to this
            // new list, so after the call the caller's attachments hold ciphertext and the escaped
            // names.
            data.attachments = new List<attachment>();

            //encrypt attachment binary data
            foreach (attachment attachment in attachments)
            {
                //make sure no XML characters are included
                attachment.name = attachment.name
                            .Replace("&", "&amp;")
                            .Replace("<", "&lt;")
                            .Replace(">", "&gt;");

                // The attachment text is turned into bytes with the code page 28591 encoding; the
                // same bytes are both encrypted and hashed, so the hash below covers the
                // plaintext, not the ciphertext.
                byte[] attBuffer = System.Text.Encoding.GetEncoding(28591).GetBytes(attachment.data);
                (byte[], byte[], byte[]) _encAttachment = CryptoUtil.encrypt_gcm_bytes(attBuffer, encKey);

                byte[] _att_data_enc = _encAttachment.Item1;        // This is the encrypted data.
                byte[] _att_nonce_enc = _encAttachment.Item2;       // This is the nonce used to encrypt data.
                byte[] _att_tag_enc = _encAttachment.Item3;         // This is the tag generated by encryption.

                attachment.data = Convert.ToBase64String(_att_data_enc);
                attachment.iv = Convert.ToBase64String(_att_nonce_enc);
                attachment.tag = Convert.ToBase64String(_att_tag_enc);
                // The key string from the init response is stored unchanged, whereas the subject
                // stores the re-encoded decoded key.
                attachment.key = response.key.value;
                // Integer division of the ciphertext length: 1500 bytes gives 1, and anything
                // under 1024 bytes gives 0.
                attachment.sizeKB = _att_data_enc.Length / 1024;
                // SHA-256 of the plaintext bytes, Base64-encoded, so the recipient can check the
                // content after decrypting it.
                attachment.hash = Convert.ToBase64String(CryptoUtil.sha256_hash_bytes(attBuffer));

                data.attachments.Add(attachment);
            }
            // The body pairs the message token from InitMessage with the encrypted subject and
            // attachments.
            string json = JsonConvert.SerializeObject(new { messageToken = response.messageToken, encryptedData = data });
            string endpoint = "bea_send_message";
            return CallAPI<SendMessageResponse>(client, endpoint, bexIdent, json);
        }

        //bea_save_message
        public BasicResponse SaveMessage(RestClient client,
            string bexIdent,
            Messageinfo messageinfo,
            List<attachment> attachments,
            MessageInitResponse response)
        {
            //make sure no XML characters are included
            messageinfo.betreff = messageinfo.betreff
                            .Replace("&", "&amp;")
                            .Replace("<", "&lt;")
                            .Replace(">", "&gt;");

            //nonce,tag,encrypted
            encrypted_data data = new encrypted_data();
            // Builds the same encrypted payload as SendMessage but for bea_save_message; each
            // attachment is encrypted from its string with EncryptWithBouncyCastle instead of
            // encrypt_gcm_bytes, and the call returns a BasicResponse.
            data.encSubject = new encSubject();
            byte[] encKey = Convert.FromBase64String(response.key.value);

            //encrypt Subject
            (byte[], byte[], byte[]) _encSubject = CryptoUtil.EncryptWithBouncyCastle(messageinfo.betreff, encKey);
            data.encSubject.data = Convert.ToBase64String(_encSubject.Item1);
            data.encSubject.iv = Convert.ToBase64String(_encSubject.Item2);
            data.encSubject.tag = Convert.ToBase64String(_encSubject.Item3);
            data.encSubject.key = Convert.ToBase64String(encKey);

            data.attachments = new List<attachment>();

            //encrypt attachment binary data
            foreach (attachment attachment in attachments)
            {
                //make sure no XML characters are included
                attachment.name = attachment.name
                            .Replace("&", "&amp;")
                            .Replace("<", "&lt;")
                            .Replace(">", "&gt;");

                (byte[], byte[], byte[]) _encAttachment = CryptoUtil.EncryptWithBouncyCastle(attachment.data, encKey);
                // The hash is taken from attachment.data before the assignment further down
                // replaces that field with Base64 ciphertext; moving it after that line would hash
                // the ciphertext.
                attachment.hash = Convert.ToBase64String(CryptoUtil.sha256_hash_bytes(System.Text.Encoding.GetEncoding(28591).GetBytes(attachment.data)));
                attachment.iv = Convert.ToBase64String(_encAttachment.Item2);
                attachment.tag = Convert.ToBase64String(_encAttachment.Item3);
                attachment.key = Convert.ToBase64String(encKey);
                attachment.data = Convert.ToBase64String(_encAttachment.Item1);
                // Size in whole kilobytes of the raw ciphertext, rounded down, e.g. 2047 bytes
                // gives 1.
                attachment.sizeKB = _encAttachment.Item1.Length / 1024;
                data.attachments.Add(attachment);
            }
            // Same body shape as SendMessage: messageToken plus encryptedData.
            string json = JsonConvert.SerializeObject(new { messageToken = response.messageToken, encryptedData = data });
            string endpoint = "bea_save_message";
            return CallAPI<BasicResponse>(client, endpoint, bexIdent, json);
        }

        //bea_send_message_validation
        public BasicResponse SendMessageValidation(RestClient client, string bexIdent, string validationTokenMSG, List<validation> encyrptedValidations, string sessionKey)
        {
            //decryt client values and client decrypted values to server
            List<validation> l = new List<validation>();
            // A null list is skipped, so the request still goes out with an empty validations
            // array.
            if (encyrptedValidations != null)
                foreach (validation item in encyrptedValidations)
                {
                    // The session key and the item's IV, tag and ciphertext are all
                    // Base64-decoded; a malformed value throws and stops the call before any
                    // request is made.
                    byte[] pKey = Convert.FromBase64String(sessionKey);
                    byte[] nonce = Convert.FromBase64String(item.iv);
                    byte[] tag = Convert.FromBase64String(item.tag);
                    byte[] cipherText = Convert.FromBase64String(item.data);

                    validation val_tmp = new validation();
                    val_tmp.id = item.id;
                    (string, byte[]) recovered = CryptoUtil.DecryptWithBouncyCastle(cipherText, nonce, tag, pKey);

                    // Only the decrypted bytes are kept, re-encoded as Base64, under the original
                    // id; IV and tag are not passed on.
                    val_tmp.data = Convert.ToBase64String(recovered.Item2);
                    l.Add(val_tmp);
                }


            // The server gets the validation token and the list of id and plaintext pairs, in the
            // order the encrypted items came in.
            string json = JsonConvert.SerializeObject(new { validationTokenMSG = validationTokenMSG, validations = l });
            string endpoint = "bea_send_message_validation";
            return CallAPI<BasicResponse>(client, endpoint, bexIdent, json);
        }

        //bea_send_message_validation
        public BasicResponse SendMessageValidationPJ(RestClient client, string bexIdent, string validationTokenMSG, List<validation> validations, string sessionKey)
        {
            // Does the same job as SendMessageValidation but decrypts with the private
            // decrypt_gcm_bytes helper and sends a typed request object instead of an anonymous
            // one.
            SendMessageValidationRequest validationrequest = new SendMessageValidationRequest();
            validationrequest.ValidationTokenMSG = validationTokenMSG;

            //decryt client values and client decrypted values to server
            foreach (validation v in validations)
            {
                // The list is iterated without a null check, so a null validations argument throws
                // before any request is sent.
                byte[] pKey = Convert.FromBase64String(sessionKey);
                byte[] nonce = Convert.FromBase64String(v.iv);
                byte[] tag = Convert.FromBase64String(v.tag);
                byte[] cipherText = Convert.FromBase64String(v.data);
                // The recovered bytes are Base64-encoded, so the value sent is Base64 text rather
                // than raw plaintext.
                string plainText = Convert.ToBase64String(decrypt_gcm_bytes(cipherText, nonce, tag, pKey));
                validation val_tmp = new validation();
                val_tmp.id = v.id;
                val_tmp.data = plainText;
                // Validations is added to without being created here, so the request type must
                // supply a ready list.
                validationrequest.Validations.Add(val_tmp);
            }
            // The JSON keys come from the members of SendMessageValidationRequest as Newtonsoft
            // serializes them.
            string json = JsonConvert.SerializeObject(validationrequest);
            return CallAPI<BasicResponse>(client, "bea_send_message_validation", bexIdent, json);
        }

        //bea_get_message
        public GetMessageResponse GetMessage(RestClient client, string bexIdent, string sessionkey, string token, string messageId)
        {
            string json = JsonConvert.SerializeObject(new { token = token, messageId = messageId });
            string endpoint = "bea_get_message";
            // The message is fetched first; everything after this works on that response object
            // and returns it with decrypted fields added.
            GetMessageResponse response = CallAPI<GetMessageResponse>(client, endpoint, bexIdent, json);

            // Both result lists are created before the error check, so callers get empty lists,
            // not nulls, when the server reports an error.
            response.decryptedObjects = new List<GetMessageResponse.DecryptedObject>();
            response.decryptedAttachments = new List<GetMessageResponse.DecryptedAttachment>();

            // Decryption runs only when the error text is null, empty or whitespace.
            if (string.IsNullOrWhiteSpace(response.error))
            {
                // Collects name and key pairs read from project_coco objects; the attachment loop
                // further down looks attachment keys up in it by reference.
                List<GetMessageResponse.AttachmentCipherData> _attachmentCipherDatas = new List<GetMessageResponse.AttachmentCipherData>();

                string strDecObj = "";
                string attachmentKey = "";
                string xMLdataStr_dec = "";
                byte[] pKey = null;
                byte[] nonce = null;
                byte[] tag = null;
                byte[] cipherText = null;

                byte[] plainText = null;
                try
                {
                    //Mutterdatei
                    if (response.metaData.subject != null && response.metaData.subject.iv != "" && response.metaData.subject.tag != "" && response.metaData.subject.value != "")
                    {
                        // The subject is decrypted with the session key and read as UTF-8; this
                        // only runs when the subject object exists and its IV, tag and value are
                        // non-empty.
                        pKey = Convert.FromBase64String(sessionkey);
                        nonce = Convert.FromBase64String(response.metaData.subject.iv);
                        tag = Convert.FromBase64String(response.metaData.subject.tag);
                        cipherText = Convert.FromBase64String(response.metaData.subject.value);
                        (string, byte[]) recovered2 = CryptoUtil.DecryptWithBouncyCastle(cipherText, nonce, tag, pKey);
                        response.decSubject = System.Text.Encoding.UTF8.GetString(recovered2.Item2);
                    }

                    if (response.encryptedObjects != null)
                    {
                        foreach (GetMessageResponse.EncryptedObject encobj in response.encryptedObjects)
                        {
                            // Two stages: the object's encKey is decrypted with the session key,
                            // and the plaintext it yields becomes the key for decrypting enc_data
                            // with enc_iv and enc_tag.
                            pKey = Convert.FromBase64String(sessionkey);
                            nonce = Convert.FromBase64String(encobj.encKeyInfo.encKey.iv);
                            tag = Convert.FromBase64String(encobj.encKeyInfo.encKey.tag);
                            cipherText = Convert.FromBase64String(encobj.encKeyInfo.encKey.value);

                            (string, byte[]) recovered = CryptoUtil.DecryptWithBouncyCastle(cipherText, nonce, tag, pKey);
                            strDecObj = recovered.Item1;
                            plainText = recovered.Item2;

                            //Daten-Encyrption Key
                            pKey = plainText;
                            //Daten entschlüsseln
                            nonce = Convert.FromBase64String(encobj.enc_iv);
                            tag = Convert.FromBase64String(encobj.enc_tag);
                            cipherText = Convert.FromBase64String(encobj.enc_data);

                            (string, byte[]) recovered2 = CryptoUtil.DecryptWithBouncyCastle(cipherText, nonce, tag, pKey);
                            strDecObj = recovered2.Item1;
                            plainText = recovered2.Item2;

                            // The decrypted object is read as UTF-8 XML; RemoveBOM runs before
                            // LoadXml, and a document that still fails to parse throws out of
                            // GetMessage.
                            xMLdataStr_dec = System.Text.Encoding.UTF8.GetString(plainText);

                            //parse EEB Data
                            XmlDocument doc_eeb_xmlDoc = new XmlDocument();
                            doc_eeb_xmlDoc.LoadXml(RemoveBOM(xMLdataStr_dec));

                            // The prefixes registered here are the ones the XPath queries below
                            // use for the osci, xenc and ds elements.
                            XmlNamespaceManager ns_mgr = new XmlNamespaceManager(doc_eeb_xmlDoc.NameTable);
                            ns_mgr.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#");
                            ns_mgr.AddNamespace("osci", "http://www.osci.de/2002/04/osci");
                            ns_mgr.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/");
                            ns_mgr.AddNamespace("xenc", "http://www.w3.org/2001/04/xmlenc#");
                            ns_mgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance");

                            List<string> enc = new List<string>();
                            string encField = "";

                            // Every osci:Base64Content element anywhere in the object is visited,
                            // in document order.
                            XmlNodeList nodes = doc_eeb_xmlDoc.SelectNodes("descendant::osci:Base64Content", ns_mgr);
                            foreach (System.Xml.XmlNode node in nodes)
                            {
                                if (node.InnerText != null)
                                {
                                    // The element text is converted by CryptoUtil.AsciiToByteUTF8
                                    // into the string that the steps below scan as text, parse as
                                    // XML or deserialize as JSON.
                                    encField = CryptoUtil.AsciiToByteUTF8(node.InnerText);

                                    // Try to fetch some values...by accepting the fact, that the XMl might not be valid
                                    try
                                    {
                                        // The value is cut from just after "user_id=" (8
                                        // characters) up to the next CRLF: for
                                        // "a\r\nuser_id=ABC\r\nb" the start index is 11, the
                                        // length 3, giving "ABC"; with no CRLF after it the
                                        // Substring call throws, the empty catch swallows it and
                                        // safeId stays empty.
                                        if (string.IsNullOrWhiteSpace(response.metaData.sender.safeId) && encobj.enc_name == "govello_coco" && encField.Contains("user_id="))
                                        {
                                            try
                                            {
                                                response.metaData.sender.safeId = encField.Substring(encField.IndexOf("user_id=") + 8, encField.Substring(encField.IndexOf("user_id=") + 8).IndexOf("\r\n"));
                                            }
                                            catch (Exception)
                                            {
                                            }
                                        }

                                        // Create a fake document, that contains only the value we found, so we can use the schema to easily fetch the value
                                        XmlDocument doc_helper_xmlDoc = new XmlDocument();
                                        // The text scan above comes before this parse, so a
                                        // govello_coco content that is not XML still yields the
                                        // user id, while the lookups below are skipped when
                                        // LoadXml throws.
                                        doc_helper_xmlDoc.LoadXml(RemoveBOM(encField));

                                        // Load subject if necessary
                                        if (string.IsNullOrWhiteSpace(response.decSubject))
                                        {
                                            // Absolute paths only match a root element Nachricht
                                            // without a namespace; each field is filled only while
                                            // still empty, so a subject decrypted from the
                                            // metadata or found in an earlier node wins.
                                            XmlNode nodeSubject = doc_helper_xmlDoc.SelectSingleNode("/Nachricht/Betreff");
                                            if (nodeSubject != null && !string.IsNullOrWhiteSpace(nodeSubject.InnerText))
                                            {
                                                response.decSubject = nodeSubject.InnerText.Trim();
                                            }
                                        }

                                        // Load Aktenzeichen_Empfaenger if necessary
                                        if (string.IsNullOrWhiteSpace(response.metaData.referenceNumber))
                                        {
                                            XmlNode nodeRefNumber = doc_helper_xmlDoc.SelectSingleNode("/Nachricht/Aktenzeichen_Empfaenger");
                                            if (nodeRefNumber != null && !string.IsNullOrWhiteSpace(nodeRefNumber.InnerText))
                                            {
                                                response.metaData.referenceNumber = nodeRefNumber.InnerText.Trim();
                                            }
                                        }

                                        // Load Aktenzeichen_Absender if necessary
                                        if (string.IsNullOrWhiteSpace(response.metaData.referenceJustice))
                                        {
                                            XmlNode nodeRefNumberJustice = doc_helper_xmlDoc.SelectSingleNode("/Nachricht/Aktenzeichen_Absender");
                                            if (nodeRefNumberJustice != null && !string.IsNullOrWhiteSpace(nodeRefNumberJustice.InnerText))
                                            {
                                                response.metaData.referenceJustice = nodeRefNumberJustice.InnerText.Trim();
                                            }
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        // We don't care about potential errors...we are just trying to get some values
                                    }

                                    // Read nutzer_id from ProjectCoco file, because it doesn't seem to be available in the message attributes
                                    if (encobj.enc_name == "project_coco" && string.IsNullOrWhiteSpace(response.metaData.sender.safeId))
                                    {
                                        try
                                        {
                                            // Create a fake document, that contains only the value we found, so we can use the schema to easily fetch the value
                                            XmlDocument doc_helper_xmlDoc = new XmlDocument();
                                            // Parsed again inside its own try, so a failure in the
                                            // block above does not stop the Visitenkarte lookup,
                                            // and a failure here does not affect the remaining
                                            // steps.
                                            doc_helper_xmlDoc.LoadXml(RemoveBOM(encField));

                                            // Load nutzer_id
                                            XmlNode nodeUserId = doc_helper_xmlDoc.SelectSingleNode("/Visitenkarte/Nutzer_ID");
                                            if (nodeUserId != null && !string.IsNullOrWhiteSpace(nodeUserId.InnerText))
                                            {
                                                response.metaData.sender.safeId = nodeUserId.InnerText.Trim();
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            // We don't care about potential errors...we are just trying to get some values
                                        }
                                    }

                                    //generates a beMessage based on the beaMessage.json file
                                    if (encobj.enc_name == "beaMessage.json")
                                    {
                                        // Null JSON values leave the target's defaults in place
                                        // and unknown keys do not throw; a content that is not
                                        // valid JSON still throws, and the outer catch passes that
                                        // on to the caller.
                                        JsonSerializerSettings jsonSerializerSettings = new JsonSerializerSettings
                                        {
                                            NullValueHandling = NullValueHandling.Ignore,
                                            MissingMemberHandling = MissingMemberHandling.Ignore
                                        };

                                        response.decMessage = JsonConvert.DeserializeObject<GetMessageResponse.DecMessageClass>(encField, jsonSerializerSettings);
                                    }

                                    // Every converted content is kept, whether or not any value
                                    // could be taken from it.
                                    enc.Add(encField);
                                }
                            }

                            if (encobj.enc_name == "project_coco")
                            {
                                //EncryptedData id
                                nodes = doc_eeb_xmlDoc.SelectNodes("/osci:ContentContainer/xenc:EncryptedData[*]/xenc:CipherData/xenc:CipherReference/@URI", ns_mgr);
                                // The CipherReference URIs and the MgmtData keys are paired by
                                // position, so the n-th URI gets the n-th key.
                                List<string> enc_ids = new List<string>();
                                foreach (System.Xml.XmlNode node in nodes)
                                {
                                    if (node.InnerText != null)
                                    {
                                        enc_ids.Add(node.InnerText);
                                    }
                                }

                                //KeyInfo
                                nodes = doc_eeb_xmlDoc.SelectNodes("/osci:ContentContainer/xenc:EncryptedData[*]/ds:KeyInfo/ds:MgmtData", ns_mgr);
                                List<string> enc_keys = new List<string>();
                                foreach (System.Xml.XmlNode node in nodes)
                                {
                                    if (node.InnerText != null)
                                    {
                                        enc_keys.Add(node.InnerText);
                                    }
                                }
                                int enc_idx = 0;
                                foreach (string id in enc_ids)
                                {
                                    GetMessageResponse.AttachmentCipherData al = new GetMessageResponse.AttachmentCipherData();
                                    // Removes every "cid:" in the URI, so "cid:doc.pdf" becomes
                                    // the name "doc.pdf", which must equal an attachment's
                                    // reference for its key to be found.
                                    al.name = id.Replace("cid:", "");
                                    al.key = enc_keys[enc_idx];
                                    _attachmentCipherDatas.Add(al);
                                    enc_idx++;
                                }
                            }
                            // One entry per encrypted object: its name, the whole decrypted XML
                            // and the list of extracted contents.
                            GetMessageResponse.DecryptedObject decryptedObject = new GetMessageResponse.DecryptedObject();
                            decryptedObject.name = encobj.enc_name;
                            decryptedObject.data = xMLdataStr_dec;
                            decryptedObject.value = enc;
                            response.decryptedObjects.Add(decryptedObject);
                        }
                    }

                    // Reset, then set again for every attachment, so a key found for one
                    // attachment is never reused for the next.
                    attachmentKey = "";

                    //this is a workaround since ej50 client does not reference the enryption key for attachments model v3-final-fix
                    //and its not existing in the v4 model, therefore we are taking from the message metadata as 100% hack....
                    //both versions v3-final-fix and v4: decrypting attachments in CBC encrypted form and use the beMessage encryption key
                    if (response.attachments != null)
                        foreach (var att in response.attachments)
                        {
                            // Looks up the key paired with this attachment's reference; when none
                            // matches, the empty string steers the CBC branch to att.key.
                            attachmentKey = _attachmentCipherDatas.FirstOrDefault(cipherData => cipherData.name == att.reference)?.key ?? "";

                            // The CBC path is taken for the AES-256-CBC algorithm URI, or when
                            // both IV and tag are exactly empty; every other attachment is
                            // decrypted as GCM with the looked-up key.
                            if (att.symEncAlgorithm == "http://www.w3.org/2001/04/xmlenc#aes256-cbc" || (att.iv == "" && att.tag == ""))
                            {
                                //FIX 1.6
                                if (string.IsNullOrWhiteSpace(att.iv))
                                {
                                    // With no separate IV the first 16 bytes of the decoded data
                                    // are the IV and the rest is ciphertext: 48 decoded bytes give
                                    // a 16-byte IV and 32 bytes of ciphertext, so the data must
                                    // decode to at least 16 bytes.
                                    byte[] ivAndData = Convert.FromBase64String(att.data);

                                    nonce = new Byte[16];

                                    cipherText = new byte[ivAndData.Length - 16];

                                    Buffer.BlockCopy(ivAndData, 0, nonce, 0, 16);

                                    Buffer.BlockCopy(ivAndData, 16, cipherText, 0, ivAndData.Length - 16);
                                }
                                else
                                {
                                    // With an IV of its own, the whole decoded data is ciphertext.
                                    nonce = Convert.FromBase64String(att.iv);

                                    cipherText = Convert.FromBase64String(att.data);
                                }

                                // Prefers the key paired in the project_coco data and falls back
                                // to the attachment's own key; DecryptCBC then takes the key
                                // first, unlike the GCM helper.
                                if (string.IsNullOrWhiteSpace(attachmentKey))
                                    pKey = Convert.FromBase64String( att.key);
                                else
                                    pKey = Convert.FromBase64String(attachmentKey);

                                (string, byte[]) recovered = CryptoUtil.DecryptCBC(pKey, cipherText, nonce);
                                xMLdataStr_dec = recovered.Item1;
                                plainText = recovered.Item2;

                                // Writes the name of each CBC-decrypted attachment to the console.
                                Console.WriteLine("decAttachment: {0}", att.reference);
                            }
                            else
                            {
                                // The GCM branch uses only the looked-up key, with no fallback to
                                // att.key.
                                pKey = Convert.FromBase64String(attachmentKey);

                                nonce = Convert.FromBase64String(att.iv);
                                tag = Convert.FromBase64String(att.tag);
                                cipherText = Convert.FromBase64String(att.data);

                                (string, byte[]) recovered = CryptoUtil.DecryptWithBouncyCastle(cipherText, nonce, tag, pKey);
                                xMLdataStr_dec = recovered.Item1;
                                plainText = recovered.Item2;
                            }

                            // The plaintext bytes are stored with the type, size and hash copied
                            // from the server's record; size and hash are not recomputed from the
                            // plaintext.
                            GetMessageResponse.DecryptedAttachment att_dec = new GetMessageResponse.DecryptedAttachment();
                            att_dec.name = att.reference;
                            att_dec.data = plainText;
                            att_dec.type = att.type;
                            att_dec.sizeKB = att.sizeKB;
                            att_dec.hashValue = att.hashValue;
                            response.decryptedAttachments.Add(att_dec);

                            //Check if the message contains some additional information within the xjustiz_nachricht.xml attachment
                            if (att.reference == "xjustiz_nachricht.xml")
                            {
                                // Cleared before parsing, so these fields are empty strings rather
                                // than stale or null even when the XML cannot be read; eebAccepted
                                // is not reset here.
                                response.eebID = "";
                                response.rejectCode = "";
                                response.rejectReason = "";
                                try
                                {
                                    XmlDocument doc_ExtendendInformation = new XmlDocument();
                                    doc_ExtendendInformation.LoadXml(RemoveBOM(System.Text.Encoding.UTF8.GetString(plainText)));

                                    XmlNamespaceManager ns_mgr = new XmlNamespaceManager(doc_ExtendendInformation.NameTable);
                                    ns_mgr.AddNamespace("tns", "http://www.xjustiz.de");
                                    ns_mgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance");

                                    // Check if an EEB has been requested
                                    XmlNodeList nodes_EEBRequested = doc_ExtendendInformation.SelectNodes("descendant::tns:ruecksendungEEB.erforderlich", ns_mgr);
                                    // The first node whose text is "true" in any case or "1" sets
                                    // the flag and ends the loop; other values leave
                                    // eebAngefordert unchanged.
                                    foreach (XmlNode node in nodes_EEBRequested)
                                    {
                                        if (node != null && !string.IsNullOrWhiteSpace(node.InnerText))
                                        {
                                            if (node.InnerText.Trim().ToLower() == "true" || node.InnerText.Trim() == "1")
                                            {
                                                response.metaData.eebAngefordert = "true";
                                                break;
                                            }
                                        }
                                    }

                                    // Check whether the related message have been identified
                                    XmlNode node_RelatedMessage = doc_ExtendendInformation.SelectSingleNode("descendant::tns:eigeneNachrichtenID", ns_mgr);
                                    // Takes the untrimmed text of the first eigeneNachrichtenID
                                    // element found as the related message id.
                                    if (node_RelatedMessage != null && !string.IsNullOrWhiteSpace(node_RelatedMessage.InnerText))
                                    {
                                        response.eebID = node_RelatedMessage.InnerText;
                                    }

                                    // Check whether the message was rejected
                                    node_RelatedMessage = doc_ExtendendInformation.SelectSingleNode("descendant::tns:stoerungsmeldung/tns:stoerungsID/code", ns_mgr);
                                    // The final step code has no prefix, so in XPath it matches
                                    // only an element with no namespace; a match marks the message
                                    // as not accepted.
                                    if (node_RelatedMessage != null && !string.IsNullOrWhiteSpace(node_RelatedMessage.InnerText))
                                    {
                                        response.eebAccepted = false;
                                        response.rejectCode = node_RelatedMessage.InnerText;
                                    }

                                    // Check the reject reason
                                    node_RelatedMessage = doc_ExtendendInformation.SelectSingleNode("descendant::tns:stoerungsmeldung/tns:stoerungsGrund", ns_mgr);
                                    if (node_RelatedMessage != null && !string.IsNullOrWhiteSpace(node_RelatedMessage.InnerText))
                                    {
                                        response.eebAccepted = false;
                                        response.rejectReason = node_RelatedMessage.InnerText;
                                    }

                                    // Check if the message was confirmed
                                    node_RelatedMessage = doc_ExtendendInformation.SelectSingleNode("descendant::tns:empfangsbestaetigung", ns_mgr);
                                    // This check runs after the rejection checks, so when both a
                                    // rejection and a confirmation are present, eebAccepted ends
                                    // up true.
                                    if (node_RelatedMessage != null && !string.IsNullOrWhiteSpace(node_RelatedMessage.InnerText))
                                    {
                                        response.eebAccepted = true;
                                        response.acceptedOn = node_RelatedMessage.InnerText;
                                    }

                                    // Fall back to look for the aktenzeichen, if it hasn't been found before
                                    if (response.metaData.referenceJustice == "")
                                    {
                                        // These fallbacks only run when the field is an empty
                                        // string, and unlike the earlier lookups they store the
                                        // text without trimming.
                                        XmlNode nodeRefNumberJustice = doc_ExtendendInformation.SelectSingleNode("descendant::tns:aktenzeichen.absender", ns_mgr);
                                        if (nodeRefNumberJustice != null && !string.IsNullOrWhiteSpace(nodeRefNumberJustice.InnerText))
                                        {
                                            response.metaData.referenceJustice = nodeRefNumberJustice.InnerText;
                                        }
                                    }

                                    // Fall back to look for the aktenzeichen, if it hasn't been found before
                                    if (response.metaData.referenceNumber == "")
                                    {
                                        XmlNode nodeRefNumberRecipient = doc_ExtendendInformation.SelectSingleNode("descendant::tns:aktenzeichen.empfaenger", ns_mgr);
                                        if (nodeRefNumberRecipient != null && !string.IsNullOrWhiteSpace(nodeRefNumberRecipient.InnerText))
                                        {
                                            response.metaData.referenceNumber = nodeRefNumberRecipient.InnerText;
                                        }
                                    }
                                }
                                catch
                                {
                                    //not the best way to handle it but first version is intended to work in productive environments
                                }
                            }
                        }

                    // Read nutzer_id from the vhn.xml attachment after finishing processing the attachments
                    if (string.IsNullOrWhiteSpace(response.metaData.sender.safeId))
                    {
                        // Runs once all attachments are done and only while the sender id is still
                        // empty after every earlier source.
                        if (response.vhn2attachments != null)
                        {
                            foreach (var att in response.vhn2attachments)
                            {
                                //xml with visitenkarte (vhn2/bea_urn_virtual_hard_disk)
                                if (att.reference == "vhn.xml")
                                {
                                    try
                                    {
                                        XmlDocument doc_ExtendendInformation = new XmlDocument();
                                        // The vhn.xml data is only Base64-decoded and read as
                                        // UTF-8, with no decryption step.
                                        doc_ExtendendInformation.LoadXml(RemoveBOM(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(att.data))));

                                        XmlNamespaceManager ns_mgr = new XmlNamespaceManager(doc_ExtendendInformation.NameTable);
                                        ns_mgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance");

                                        // Check for name and user_id
                                        XmlNode node_Name = doc_ExtendendInformation.SelectSingleNode("descendant::Name", ns_mgr);
                                        XmlNode node_UserId = doc_ExtendendInformation.SelectSingleNode("descendant::Nutzer_ID", ns_mgr);
                                        // Both Name and Nutzer_ID must hold text, and the id is
                                        // written only when safeId is exactly an empty string.
                                        if (node_Name != null && !string.IsNullOrWhiteSpace(node_Name.InnerText) && node_UserId != null && !string.IsNullOrWhiteSpace(node_UserId.InnerText))
                                        {
                                            if (response.metaData.sender.safeId == "")
                                            {
                                                response.metaData.sender.safeId = node_UserId.InnerText;
                                            }
                                        }
                                    }
                                    catch
                                    {
                                        // We don't want our code to break, just for trying to read such information
                                    }
                                }
                            }
                        }
                    }
                }
                catch
                {
                    // Errors outside the inner best-effort blocks go to the caller with their
                    // original stack trace.
                    throw;
                }
            }
            // The response is returned in every case; when the server reported an error it carries
            // only the empty lists added above.
            return response;
        }

        //bea_delete_message
        public BasicResponse DeleteMessage(RestClient client, string bexIdent, string sessionkey, string token, string messageId)
        {
            // Only the token and message id are serialized into the body.
            string json = JsonConvert.SerializeObject(new { token = token, messageId = messageId });
            string endpoint = "bea_delete_message";
            return CallAPI<BasicResponse>(client, endpoint, bexIdent, json);
        }


        //bea_get_message/confirmations
        public MessageConfirmationsResponse GetMessageConfirmations(RestClient client, string bexIdent, string token, string messageId)
        {
            // Same token and message id body as DeleteMessage, read into a
            // MessageConfirmationsResponse.
            string json = JsonConvert.SerializeObject(new { token = token, messageId = messageId });
            string endpoint = "bea_get_message_confirmations";
            return CallAPI<MessageConfirmationsResponse>(client, endpoint, bexIdent, json);
        }

        //bex_get_gericht_codes
        public beA_identity GetGerichtCodes(RestClient client, string bexIdent, string token)
        {
            // Token-only body; the answer is read into a beA_identity.
            string json = JsonConvert.SerializeObject(new { token = token });
            string endpoint = "bex_get_gericht_codes";
            return CallAPI<beA_identity>(client, endpoint, bexIdent, json);
        }

        // Remove BOM manually since .NET XmlDocument.Load / LoadXml cannot handle it
        public static string RemoveBOM(string xmlString)
        {
            // Starts as the input, so the input is returned unchanged when no BOM is found, when
            // removal would not leave a leading "<", or when an exception occurs, which for null
            // input means null comes back.
            string xmlStringToReturn = xmlString;

            try
            {
                // Create BOM string from preamble
                string byteOrderMarkUtf8 = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.UTF8.GetPreamble());
                if (xmlString.StartsWith(byteOrderMarkUtf8, StringComparison.Ordinal))
                {
                    // Remove BOM if we find it
                    xmlStringToReturn = xmlString.Remove(0, byteOrderMarkUtf8.Length);

                    // Make sure the remaining string still starts with an xml tag
                    if (!xmlStringToReturn.StartsWith("<"))
                        xmlStringToReturn = xmlString;
                }

            }
            catch (Exception)
            {
                // We don't want our code to break, just for trying to cleanup some xml content
            }

            // At most one leading BOM character is removed.
            return xmlStringToReturn;
        }

        /// <summary>
        /// AES-GCM decryption with BouncyCastle; the tag length sets the MAC size, and the
        /// plaintext comes back in a buffer as long as the ciphertext, since GCM does not change
        /// the length.
        /// </summary>
        private byte[] decrypt_gcm_bytes(byte[] ciphertext, byte[] nonce, byte[] tag, byte[] key)
        {
            // For a 100-byte ciphertext the buffer is 100 bytes, and the tag is not part of the
            // output.
            byte[] UnencryptedData = new byte[ciphertext.Length];
            try
            {
                GcmBlockCipher decipher = new GcmBlockCipher(new AesEngine());
                // The MAC size is given in bits: a 16-byte tag gives 128.
                AeadParameters parameters = new AeadParameters(new KeyParameter(key), tag.Length * 8, nonce);
                decipher.Init(false, parameters);
                // BouncyCastle's GCM expects the tag appended to the ciphertext when decrypting,
                // so 100 + 16 bytes go in as one 116-byte array.
                byte[] encryptedBytes = ciphertext.Concat(tag).ToArray();
                int len = decipher.ProcessBytes(encryptedBytes, 0, encryptedBytes.Length, UnencryptedData, 0);
                // DoFinal writes whatever plaintext ProcessBytes held back, starting at offset
                // len, and checks the tag; a mismatch throws, and the catch passes that on
                // unchanged.
                decipher.DoFinal(UnencryptedData, len);
            }
            catch (Exception)
            {
                throw;
            }
            return UnencryptedData;
        }
    }
}
