STUBS = stubs/libuser32.so stubs/libkernel32.so stubs/libwinmm.so
# Mono finds user32.dll and winmm.dll as libuser32.so and libwinmm.so on LD_LIBRARY_PATH;
# kernel32.dll goes to the process's own symbols, so its stand-in is preloaded.
STUB_ENV = LD_LIBRARY_PATH=$(CURDIR)/stubs LD_PRELOAD=$(CURDIR)/stubs/libkernel32.so MONO_IOMAP=all
EXE = src/bin/Debug/net48/BigStretch.exe

build: $(STUBS)
	dotnet build src

stubs/libuser32.so: stubs/user32.c
	gcc -shared -fPIC -Wall -o $@ $< -lX11 -lXss

stubs/lib%.so: stubs/%.c
	gcc -shared -fPIC -Wall -o $@ $<

test: $(STUBS)
	$(STUB_ENV) xvfb-run -a dotnet test tests

run: build
	if [ -n "$$DISPLAY" ]; then $(STUB_ENV) mono $(EXE) $(ARGS); else $(STUB_ENV) xvfb-run -a mono $(EXE) $(ARGS); fi

.PHONY: build test run
