CREATE TABLE IF NOT EXISTS materialbarcodereadingsetting (
  id INT NOT NULL PRIMARY KEY,
  materialcodestartposition INT NOT NULL DEFAULT 0,
  MaterialCodeNoDigit INT NOT NULL DEFAULT 0,
  amountstartposition INT NOT NULL DEFAULT 0,
  amountnodigit INT NOT NULL DEFAULT 0,
  nodecimalforamount INT NOT NULL DEFAULT 0,
  pricestartposition INT NOT NULL DEFAULT 0,
  pricenodigit INT NOT NULL DEFAULT 0,
  NoDecimalForPrice INT NOT NULL DEFAULT 0,
  istotalpriceincode INT NOT NULL DEFAULT 0
);
