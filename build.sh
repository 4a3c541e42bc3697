#!/bin/bash
# Builds every part, stand-in and test project, then installs the stand-ins where the
# programs start them: Process.Start maps c:\cntr_dir\X to /cntr_dir/X under Mono.
set -e
cd "$(dirname "$0")"
dotnet build All.sln -nologo -v q
mkdir -p /cntr_dir
cp stubs/Rar/bin/Debug/net48/rar.exe /cntr_dir/rar.exe
cp stubs/AiServ/bin/Debug/net48/AI_SERV.exe /cntr_dir/AI_SERV.EXE
cp stubs/CloudBackup/bin/Debug/net48/CloudBackup.exe /cntr_dir/CloudBackup.exe
