#!/usr/bin/env bash
# The SOAP client's example: starts the registration stand-in on 127.0.0.1:8082, registers one
# user through New processSoapClient() (endpoint from examples/App.config) and prints the result.
cd "$(dirname "$0")/.."
python3 stubs/registration/service.py 8082 &
service=$!
sleep 1
bash examples/run.sh register
kill $service
