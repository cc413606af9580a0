-- A case document by DocumentID (within CaseID when given), columns in SOLMELIN.CaseDocument's property order (read by Utilities.ProcessCaseDocumentReader).
DROP PROCEDURE IF EXISTS uspGetDocumentDetails;
DELIMITER //
CREATE PROCEDURE uspGetDocumentDetails(IN CaseID INT, IN DocumentID VARCHAR(255))
BEGIN
  SELECT d.ID, d.CaseID, d.DocumentID, d.Type, d.SubType, d.Title, d.Description, d.Filename, d.Status, d.Timestamp, d.LastUpdatedUser,
         d.LastUpdatedTime, d.Selected, d.LockUser, d.ReceiptRequired, d.Urgent, d.SenderID, d.Sender, d.RecipientID, d.Recipient,
         d.OurRef, d.YourRef, d.FeeEarnerID
    FROM CaseDocument d
    WHERE d.DocumentID = DocumentID AND (CaseID IS NULL OR d.CaseID = CaseID);
END //
DELIMITER ;
