#!/usr/bin/env python3
# Stand-in for the product's admin console (not in this code), where an administrator issues a company an API key: a row
# of the server's om_api_key table (026 Model/om_api.vb), which 024's APITokenInspector looks up (LSDb.GetAPIByKey) for
# the api/ routes' API-Key header.
# Usage: python3 apikey.py <the server's DraleZa.db3> <company name> [key name]   prints the new key.
import secrets, sqlite3, sys

db, company = sys.argv[1], sys.argv[2]
name = sys.argv[3] if len(sys.argv) > 3 else "api"
con = sqlite3.connect(db)
row = con.execute("SELECT company_id FROM om_company_master WHERE company_name = ?", (company,)).fetchone()
if row is None:
    sys.exit("no company named " + company)
key = secrets.token_hex(16)
con.execute("INSERT INTO om_api_key (company_id, name, api_key) VALUES (?, ?, ?)", (row[0], name, key))
con.commit()
print(key)
