#!/bin/sh
# Stand-in for the site's TakeOwnershipOfRhinoDB.bat, a Windows script that hands SQL Server's
# database files to the user. Nothing needs doing here; it only says that it ran.
echo "TakeOwnershipOfRhinoDB.bat ran"
