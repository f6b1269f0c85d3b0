#!/usr/bin/env bash
# Rebuilds App's config: Support.plain.xml from the parts' tMenu lists (make-config.py), then
# Support.xml from it with the code's own clsEncrypt.EncrptData (CommLib.dll built in bin/).
set -e
cd "$(dirname "$0")"
python3 make-config.py "$@"
bin=$(cd ../../../bin && pwd)
csharp -r:"$bin/CommLib.dll" -r:System.Data -e 'var d = new System.Data.DataSet(); d.ReadXml("Support.plain.xml"); if (!CommLib.clsEncrypt.EncrptData(d, "Support.xml")) throw new System.Exception("EncrptData failed");' >/dev/null
chmod 644 Support.xml
