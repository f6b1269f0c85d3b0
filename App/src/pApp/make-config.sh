#!/usr/bin/env bash
# Makes App's config Support.xml from its readable source Support.plain.xml (tables tMenu, tSys,
# T_Other) with the code's own clsEncrypt.EncrptData (CommLib.dll built in bin/). Run it after
# editing Support.plain.xml and commit both files.
set -e
cd "$(dirname "$0")"
bin=$(cd ../../../bin && pwd)
csharp -r:"$bin/CommLib.dll" -r:System.Data -e 'var d = new System.Data.DataSet(); d.ReadXml("Support.plain.xml"); if (!CommLib.clsEncrypt.EncrptData(d, "Support.xml")) throw new System.Exception("EncrptData failed");' >/dev/null
chmod 644 Support.xml
