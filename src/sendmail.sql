-- Mail queue read and written by Sendmail (Send, SendAdmin, SendQueue, Active).
-- mail_date and mail_send are yyyyMMddHHmmss; mail_send stays NULL until the mail is sent.
CREATE TABLE IF NOT EXISTS sendmail (
  mail_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  mail_date CHAR(14) NOT NULL,
  mail_send CHAR(14) NULL,
  mail_from VARCHAR(255) NOT NULL,
  mail_to VARCHAR(255) NOT NULL,
  mail_subject VARCHAR(255) NOT NULL,
  mail_text TEXT NOT NULL
);
