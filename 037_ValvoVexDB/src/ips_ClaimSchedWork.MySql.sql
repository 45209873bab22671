DELIMITER //
DROP PROCEDURE IF EXISTS ips_ClaimSchedWork//
CREATE PROCEDURE ips_ClaimSchedWork(IN pTaskName VARCHAR(255), IN pNodeID INT, IN pPeriod INT)
BEGIN
  INSERT IGNORE INTO schedwork (TaskName, Period, ClaimDate, NodeID, ClaimStamp)
    VALUES (pTaskName, pPeriod, CURDATE(), pNodeID, NOW());
  SELECT CASE WHEN NodeID = pNodeID THEN 1 ELSE 0 END AS Claimed FROM schedwork
    WHERE TaskName = pTaskName AND Period = pPeriod AND ClaimDate = CURDATE();
END//
DELIMITER ;
