/*
 * Shape of a fetched message, held in both its encrypted and decrypted forms. Nested classes
 * mirror the nested JSON objects, and the lowercase property names match the keys directly.
 * Encrypted parts such as attachments, encryptedObjects and the metadata subject sit in the same
 * object as their decrypted counterparts.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace SOLMELIN.beA
{
    public class GetMessageResponse
    {
        /// <summary>
        /// The iv, tag and value trio recurs in Subject and in the key classes of Responses. All
        /// three are kept as strings, not bytes.
        /// </summary>
        public class EncKey
        {
            public string iv { get; set; }
            public string tag { get; set; }
            public string value { get; set; }
        }
        public class EncKeyInfo
        {
            public string encCertificate { get; set; }
            public EncKey encKey { get; set; }
            public string safeId { get; set; }
        }
        /// <summary>
        /// One encrypted item holds its data, iv, name and tag. The wrapped key sits in encKeyInfo
        /// together with a safeId and a certificate.
        /// </summary>
        public class EncryptedObject
        {
            public EncKeyInfo encKeyInfo { get; set; }
            public string enc_data { get; set; }
            public string enc_iv { get; set; }
            public string enc_name { get; set; }
            public string enc_tag { get; set; }
        }

        /// <summary>
        /// Counterpart of EncryptedObject; value is a list, so one item can carry several strings.
        /// </summary>
        public class DecryptedObject
        {
            public string data { get; set; }
            public string name { get; set; }
            public List<string> value { get; set; }
        }

        public class AttachmentCipherData
        {
            public string name { get; set; }
            public string key { get; set; }
        }
        /// <summary>
        /// Attachment in encrypted form: data and key are strings beside iv and tag. sizeKB is an
        /// int, so an absent size reads as 0.
        /// </summary>
        public class Attachment
        {
            public string reference { get; set; }
            public string iv { get; set; }
            public string tag { get; set; }
            public string key { get; set; }
            public string data { get; set; }
            public string symEncAlgorithm { get; set; }
            public string type { get; set; }
            public int sizeKB { get; set; }
            public string hashValue { get; set; }
        }
        /// <summary>
        /// Here data is raw bytes, and name and att_type are added. It shares reference, type,
        /// sizeKB and hashValue with Attachment.
        /// </summary>
        public class DecryptedAttachment
        {
            public string reference { get; set; }
            public byte[] data { get; set; }
            public string type { get; set; }
            public int sizeKB { get; set; }
            public string hashValue { get; set; }
            public string name { get; set; }
            public string att_type { get; set; }
        }

        /// <summary>
        /// Addressee and Sender have identical fields but are separate types, so one cannot be
        /// assigned to the other.
        /// </summary>
        public class Addressee
        {
            public string certificate { get; set; }
            public string name { get; set; }
            public string safeId { get; set; }
        }
        public class Sender
        {
            public string certificate { get; set; }
            public string name { get; set; }
            public string safeId { get; set; }
        }
        public class Subject
        {
            public string iv { get; set; }
            public string tag { get; set; }
            public string value { get; set; }
        }
        /// <summary>
        /// Most flags here are strings, not bools. created and zugegangen are non-nullable
        /// DateTime, so an absent value leaves DateTime.MinValue, while receptionTime stays text.
        /// </summary>
        public class MetaDataClass
        {
            public List<Addressee> addressees { get; set; }
            public string checkRequired { get; set; }
            public string confidential { get; set; }
            public DateTime created { get; set; }
            public string eebAngefordert { get; set; }
            public string messageSigned { get; set; }
            public string messageStructureType { get; set; }
            public string oneAttachmentSigned { get; set; }
            public string originatorCertificate { get; set; }
            public string originatorSignatureCertificate { get; set; }
            public string receptionTime { get; set; }
            public string referenceJustice { get; set; }
            public string referenceNumber { get; set; }
            public Sender sender { get; set; }
            public Subject subject { get; set; }
            public string urgent { get; set; }
            public DateTime zugegangen { get; set; }
        }

        public class DecMessageClass
        {
            public string messageBody { get; set; }
            public string messageSubject { get; set; }
        }

        /// <summary>
        /// The qualified names pick the nested Attachment rather than the Attachment in
        /// SOLMELIN.beA.Classes or the lowercase attachment in SOLMELIN.beA.
        /// </summary>
        public List<GetMessageResponse.Attachment>             attachments { get; set; } 
        public List<GetMessageResponse.DecryptedAttachment>    decryptedAttachments { get; set; }
        public List<GetMessageResponse.EncryptedObject>        encryptedObjects { get; set; }
        public List<GetMessageResponse.DecryptedObject>        decryptedObjects { get; set; }
        public string                                          messageId { get; set; }
        public GetMessageResponse.MetaDataClass                metaData { get; set; }
        public string                                          newEGVPMessage { get; set; }
        public string                                          osciMessageId { get; set; }
        public string                                          osciSubject { get; set; }
        public string                                          symEncAlgorithm { get; set; }
        public string                                          token { get; set; }
        public string                                          version { get; set; }
        /// <summary>
        /// Like the other response types, it carries an error string next to the payload.
        /// </summary>
        public string                                          error { get; set; }

        // decrypted subject and message body
        public string                                          decSubject { get; set; }
        public GetMessageResponse.DecMessageClass              decMessage { get; set; }

        // eeb fields
        public string                                          eebID { get; set; }
        /// <summary>
        /// eebReceipt and eebAccepted are bools that default to false, while acceptedOn is kept as
        /// text.
        /// </summary>
        public bool                                            eebReceipt { get; set; }
        public bool                                            eebAccepted { get; set; }
        public string                                          rejectCode { get; set; }
        public string                                          rejectReason { get; set; }
        public string                                          acceptedOn { get; set; }

        /// <summary>
        /// Uses the same element type as attachments, so its entries are read the same way.
        /// </summary>
        public List<GetMessageResponse.Attachment>             vhn2attachments { get; set; }
    }
}
