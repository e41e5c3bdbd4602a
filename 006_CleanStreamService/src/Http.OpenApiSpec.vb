' Produces the service's OpenAPI 3.0 description as indented JSON text, built in memory from
' Json.NET objects. BuildOpenApiSpec fills a root JObject with info, servers and components. It
' then collects one entry per route in a separate paths object, attaches that object last and
' serializes the whole tree. Nothing is read from the running server or from other members of
' Http, so the output depends only on the literals here and each call builds a fresh tree.
' Operations refer to the two security schemes under components by name, and those names tie the
' sections together.
Imports System.Web
Imports HttpMultipartParser
Imports System.Text
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Http

    ''' <summary>
    ''' Returns the spec as text rather than as a JObject, so a caller can write it straight into a
    ''' response body. It takes no arguments and reads no instance state, so two calls give
    ''' identical text. To add an endpoint, add one paths(...) assignment before paths is attached
    ''' to spec. Keep the usual operation shape: a get or post object holding tags, summary,
    ''' security and responses.
    ''' </summary>
    Public Function BuildOpenApiSpec() As String
        ' Root object. Json.NET keeps properties in insertion order, so the serialized document
        ' lists openapi, info, servers, components and paths in the order they are assigned below.
        Dim spec As New JObject()
        ' The version string tells tooling which grammar to apply. Fields used below, such as
        ' requestBody, components.securitySchemes and per-media-type examples, belong to the 3.0
        ' format. The plain string is converted implicitly to a JValue.
        spec("openapi") = "3.0.0"
        ' The collection initializer calls JObject.Add for each JProperty. Add throws if a name is
        ' added twice, so a repeated key inside any From block fails at run time rather than being
        ' overwritten. The description text is rendered at the top of documentation UIs and
        ' explains the two authentication styles that the security entries below encode.
        spec("info") = New JObject From {
                New JProperty("title", "CleanStream Service API"),
                New JProperty("description", "Encoder management, audio routing, HLS/RTMP/Icecast output configuration and diagnostics. Most endpoints require a valid session cookie (JSESSIONID) issued by /login.html; /api/* endpoints accept a Bearer API key instead."),
                New JProperty("version", "1.0")
            }
        ' servers must be an array even with one entry, hence the JArray wrapping a single
        ' JObject. Documentation tools that send test requests build each request URL from this
        ' url plus the path key.
        spec("servers") = New JArray(New JObject From {
            New JProperty("url", "http://localhost:81"),
            New JProperty("description", "Default admin UI/API port")
        })

        ' components holds reusable definitions. Only security schemes are defined here and no
        ' schemas are shared, so every request body below carries its own inline schema.
        Dim components As New JObject()
        ' Two schemes are defined. session is an apiKey carried in the JSESSIONID cookie, and
        ' bearer uses the standard Authorization: Bearer header. The keys session and bearer are
        ' the names each operation's security array refers to. Renaming one here without renaming
        ' every reference leaves those operations pointing at an undefined scheme.
        components("securitySchemes") = New JObject From {
                New JProperty("session", New JObject From {
                    New JProperty("type", "apiKey"),
                    New JProperty("in", "cookie"),
                    New JProperty("name", "JSESSIONID")
                }),
                New JProperty("bearer", New JObject From {
                    New JProperty("type", "http"),
                    New JProperty("scheme", "bearer")
                })
            }
        ' Placing components ahead of paths only affects the output order. OpenAPI resolves scheme
        ' names wherever they appear in the document.
        spec("components") = components

        ' Collects every route, keyed by its URL path. Entries are set through the indexer, which,
        ' unlike Add, replaces an existing key, so two assignments to the same path string
        ' silently keep only the later one. The first entry, /add, is a GET that documents a 400
        ' when the licence count is exceeded. Each session-protected route writes security as an
        ' array holding one requirement object whose session scope list is empty, which is how 3.0
        ' requires a cookie or bearer scheme.
        Dim paths As New JObject()

        ' ── Encoders ───────────────────────────────────────────────────────
        paths("/add") = New JObject From {
                New JProperty("get", New JObject From {
                    New JProperty("tags", New JArray("Encoders")),
                    New JProperty("summary", "Create a new encoder unit"),
                    New JProperty("description", "Creates a new encoder with default settings. Mode defaults to the system waveMode (ASIO/WAVEOUT/RTP). Returns the updated encoder list."),
                    New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                    New JProperty("responses", New JObject From {
                        New JProperty("200", New JObject From {New JProperty("description", "Encoder created")}),
                        New JProperty("400", New JObject From {New JProperty("description", "Licence count exceeded")})
                    })
                })
            }

        ' The body is JSON with a single required guid string. This operation puts one example
        ' directly under the media type, while /updateencoderinstance uses the named examples map;
        ' OpenAPI 3.0 allows only one of those two forms per media type. Only a 200 response is
        ' declared.
        paths("/deleteencoderunit") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("Encoders")),
                New JProperty("summary", "Delete an encoder unit"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("requestBody", New JObject From {
                    New JProperty("required", True),
                    New JProperty("content", New JObject From {
                        New JProperty("application/json", New JObject From {
                            New JProperty("schema", New JObject From {
                                New JProperty("type", "object"),
                                New JProperty("required", New JArray("guid")),
                                New JProperty("properties", New JObject From {
                                    New JProperty("guid", New JObject From {
                                        New JProperty("type", "string"),
                                        New JProperty("description", "EncoderUnitGuid")
                                    })
                                })
                            }),
                            New JProperty("example", New JObject From {New JProperty("guid", "89791e89-c85b-441d-8971-9d920f9c127f")})
                        })
                    })
                }),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Deleted")})
                })
            })
        }

        ' This is the richest request schema in the document. audioInputMode is limited by an enum
        ' to four values, while audioInputSettings is a free-form object whose keys are described
        ' only in prose, so a schema validator accepts any keys there. Only encoderGuid is
        ' required, so a body holding just the guid passes validation. The examples map gives one
        ' named sample per mode, and each must wrap its body in a value property. The RTP sample
        ' leaves out encoderName, which the schema treats as optional.
        paths("/updateencoderinstance") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("Encoders")),
                New JProperty("summary", "Configure an encoder's audio input mode and devices"),
                New JProperty("description", "Live-restarts the audio capture for the encoder when audioInputMode/audioInputSettings change. Supports ASIO, WAVEIN, WASAPI, RTP modes. Accepts either the legacy `audioInputMode` + `audioInputSettings` dict OR the typed `audioConfig` payload (Phase 6). When `audioConfig` is present it wins."),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("requestBody", New JObject From {
                    New JProperty("required", True),
                    New JProperty("content", New JObject From {
                        New JProperty("application/json", New JObject From {
                            New JProperty("schema", New JObject From {
                                New JProperty("type", "object"),
                                New JProperty("required", New JArray("encoderGuid")),
                                New JProperty("properties", New JObject From {
                                    New JProperty("encoderGuid", New JObject From {New JProperty("type", "string")}),
                                    New JProperty("audioInputMode", New JObject From {
                                        New JProperty("type", "string"),
                                        New JProperty("enum", New JArray("ASIO", "WAVEIN", "WASAPI", "RTP"))
                                    }),
                                    New JProperty("audioInputSettings", New JObject From {
                                        New JProperty("type", "object"),
                                        New JProperty("description", "Mode-specific keys. ASIO: drivername, inputname, outputname, inputchannel, outputchannel, friendlyname. WAVEIN/WASAPI: inputdevice, outputdevice, friendlyname. RTP: bindaddress, multicastaddress, multicastport. All modes: channelmixmode (Stereo | MonoLeft | MonoRight | MonoSum | SwapLR; MonoSum averages L+R with a -6 dB pad per leg; absent = keep current value).")
                                    }),
                                    New JProperty("encoderName", New JObject From {New JProperty("type", "string")})
                                })
                            }),
                            New JProperty("examples", New JObject From {
                                New JProperty("ASIO", New JObject From {
                                    New JProperty("value", New JObject From {
                                        New JProperty("encoderGuid", "89791e89-c85b-441d-8971-9d920f9c127f"),
                                        New JProperty("audioInputMode", "ASIO"),
                                        New JProperty("audioInputSettings", New JObject From {
                                            New JProperty("drivername", "Axia ASIO x64 Driver"),
                                            New JProperty("inputname", "Livewire 1 Left"),
                                            New JProperty("outputname", "Livewire 1 Left"),
                                            New JProperty("inputchannel", "0"),
                                            New JProperty("outputchannel", "0"),
                                            New JProperty("friendlyname", "Axia ASIO x64 Driver - Livewire 1 Left")
                                        }),
                                        New JProperty("encoderName", "EncoderUnit 1")
                                    })
                                }),
                                New JProperty("WAVEIN", New JObject From {
                                        New JProperty("value", New JObject From {
                                        New JProperty("encoderGuid", "89791e89-c85b-441d-8971-9d920f9c127f"),
                                        New JProperty("audioInputMode", "WAVEIN"),
                                        New JProperty("audioInputSettings", New JObject From {
                                            New JProperty("inputdevice", "Livewire In 01 (AXIA IP-Driver)"),
                                            New JProperty("outputdevice", "Livewire Out 10 (AXIA IP-Driver)"),
                                            New JProperty("friendlyname", "WaveIn - Livewire In 01")
                                        }),
                                        New JProperty("encoderName", "EncoderUnit 1")
                                    })
                                }),
                                New JProperty("RTP", New JObject From {
                                    New JProperty("value", New JObject From {
                                        New JProperty("encoderGuid", "89791e89-c85b-441d-8971-9d920f9c127f"),
                                        New JProperty("audioInputMode", "RTP"),
                                        New JProperty("audioInputSettings", New JObject From {
                                            New JProperty("bindaddress", "0.0.0.0"),
                                            New JProperty("multicastaddress", "239.192.0.32"),
                                            New JProperty("multicastport", "5004")
                                        })
                                    })
                                })
                            })
                        })
                    })
                }),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Configuration updated")}),
                    New JProperty("400", New JObject From {New JProperty("description", "Invalid mode or settings")}),
                    New JProperty("404", New JObject From {New JProperty("description", "Encoder not found")})
                })
            })
        }

        ' A GET with an optional integer query parameter, id; per the summary, leaving it out
        ' lists every encoder. parameters is an array of objects, so a second query parameter is
        ' added by appending another JObject to this JArray, as /api/splices does.
        paths("/encoders") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("Encoders")),
                New JProperty("summary", "List all encoders (or one by id query param)"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("parameters", New JArray(New JObject From {
                    New JProperty("name", "id"), New JProperty("in", "query"),
                    New JProperty("schema", New JObject From {New JProperty("type", "integer")}),
                    New JProperty("description", "Optional playerid filter")
                })),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Encoder JSON")})
                })
            })
        }
        ' The same listing as /encoders, placed under /api, so its security names bearer instead
        ' of session. Every /api route in this document except /api/token uses bearer. The Audio
        ' section that follows opens with /audio/devices, a GET whose optional refresh query
        ' parameter, set to 1, is documented to bypass the ten-second catalog cache.
        paths("/api/encoders") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("Encoders")),
                New JProperty("summary", "List encoders (Bearer-auth variant)"),
                New JProperty("security", New JArray(New JObject From {New JProperty("bearer", New JArray())})),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Encoder JSON")})
                })
            })
        }

        ' ── Audio ──────────────────────────────────────────────────────────
        paths("/audio/devices") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("Audio")),
                New JProperty("summary", "Lightweight cached device catalog"),
                New JProperty("description", "System-wide audio device catalog (WaveIn, WaveOut, WASAPI capture+render with stable MMDevice.IDs, ASIO drivers/inputs/outputs, network interfaces). Cached server-side for 10 seconds — pass ?refresh=1 to force a rebuild. Prefer this over /getaudioinputconfig when you only need the device list (no per-encoder state)."),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("parameters", New JArray(New JObject From {
                    New JProperty("name", "refresh"), New JProperty("in", "query"),
                    New JProperty("schema", New JObject From {New JProperty("type", "string")}),
                    New JProperty("description", "Set to 1 to bypass the cache")
                })),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Device catalog JSON")})
                })
            })
        }
        ' A templated path. OpenAPI requires the {guid} segment to be matched by a parameter with
        ' in set to path and required set to true, so renaming the placeholder without renaming
        ' the parameter gives an invalid spec. A 404 is added for an unknown guid.
        paths("/audio/encoder/{guid}") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("Audio")),
                New JProperty("summary", "Single encoder's audio input config"),
                New JProperty("description", "Returns just the audio input mode and settings for one encoder, without the full device catalog. RTP metrics included when applicable."),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("parameters", New JArray(New JObject From {
                    New JProperty("name", "guid"), New JProperty("in", "path"),
                    New JProperty("required", True),
                    New JProperty("schema", New JObject From {New JProperty("type", "string")}),
                    New JProperty("description", "EncoderUnitGuid")
                })),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Encoder config JSON")}),
                    New JProperty("404", New JObject From {New JProperty("description", "Encoder not found")})
                })
            })
        }
        ' Kept as a POST whose JSON body carries encoderGuid, unlike /audio/encoder/{guid}, which
        ' takes the guid in the path. Its description names /audio/devices plus
        ' /audio/encoder/{guid} as the lighter pair for new clients.
        paths("/getaudioinputconfig") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("Audio")),
                New JProperty("summary", "Legacy combined endpoint: device catalog + encoder config"),
                New JProperty("description", "Returns the device catalog AND the named encoder's current config in one heavy response (audioInputSettings includes channelmixmode). Prefer /audio/devices + /audio/encoder/{guid} for new code."),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("requestBody", New JObject From {
                    New JProperty("required", True),
                    New JProperty("content", New JObject From {
                        New JProperty("application/json", New JObject From {
                            New JProperty("schema", New JObject From {
                                New JProperty("type", "object"),
                                New JProperty("required", New JArray("encoderGuid")),
                                New JProperty("properties", New JObject From {
                                    New JProperty("encoderGuid", New JObject From {New JProperty("type", "string")})
                                })
                            })
                        })
                    })
                }),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Combined JSON")})
                })
            })
        }
        ' A GET with no parameters or body; only a 200 response is declared.
        paths("/getasiochannels") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("Audio")),
                New JProperty("summary", "List ASIO inputs/outputs per loaded driver"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "ASIO channel JSON")})
                })
            })
        }

        ' The two Processor routes declare no requestBody, so rendered documentation shows only
        ' the operation, its tag, session security and a 200 response, with no body fields.
        paths("/enabledprocessor") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("Processor")),
                New JProperty("summary", "Toggle StereoTool processor on/off for an encoder"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "OK")})})
            })
        }
        ' Same minimal shape as /enabledprocessor. The shared Processor tag groups both under one
        ' heading in rendered documentation.
        paths("/bypassprocessor") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("Processor")),
                New JProperty("summary", "Bypass StereoTool processing"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "OK")})})
            })
        }

        ' ── HLS ────────────────────────────────────────────────────────────
        paths("/addhlsoutputinstance") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("HLS")),
                New JProperty("summary", "Add an HLS output (file/ftp/sftp/s3/webdav)"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "Added")})})
            })
        }
        ' The HLS section opens with /addhlsoutputinstance, whose summary lists the destination
        ' kinds. This update route and the next share its minimal shape, with no request body
        ' declared.
        paths("/updatehlsoutputinstance") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("HLS")),
                New JProperty("summary", "Update an HLS output"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "Updated")})})
            })
        }
        ' The key keeps its mixed case exactly as written. Path keys are literal strings, so
        ' changing the case here changes the documented URL.
        paths("/updateHLSEncoderState") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("HLS")),
                New JProperty("summary", "Enable/disable a specific HLS encoder variant"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "OK")})})
            })
        }

        ' ── SCTE-35 ────────────────────────────────────────────────────────
        paths("/api/token") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("SCTE-35")),
                New JProperty("summary", "Exchange an API client id/secret for a Bearer token"),
                New JProperty("description", "Form-encoded clientid + secret, from an API user created in the admin UI. The token is valid for one hour and is sent as ""Authorization: Bearer <access_token>"" on every /api/* call. Read permission covers GET, Write covers POST."),
                New JProperty("requestBody", New JObject From {
                    New JProperty("required", True),
                    New JProperty("content", New JObject From {
                        New JProperty("application/x-www-form-urlencoded", New JObject From {
                            New JProperty("schema", New JObject From {
                                New JProperty("type", "object"),
                                New JProperty("required", New JArray("clientid", "secret")),
                                New JProperty("properties", New JObject From {
                                    New JProperty("clientid", New JObject From {New JProperty("type", "string")}),
                                    New JProperty("secret", New JObject From {New JProperty("type", "string")})
                                })
                            })
                        })
                    })
                }),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "access_token / token_type / expiry / expire_on")}),
                    New JProperty("401", New JObject From {New JProperty("description", "Invalid client or secret")})
                })
            })
        }

        ' Starts the bearer-only packager routes. The /api/token operation before it is the only
        ' one with no security entry, and the spec has no root-level security, so that operation
        ' declares no requirement; it is the route that issues the token the others need. Its body
        ' is form-encoded clientid and secret, and a 401 covers a wrong pair. Here the optional id
        ' query parameter narrows the list, and the description ties this id to the id of
        ' /api/setmetadata and /api/splices.
        paths("/api/packagers") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("SCTE-35")),
                New JProperty("summary", "List packagers (HLS/RTMP/Icecast), optionally one by id"),
                New JProperty("description", "The ""id"" of a packager here is what POST /api/setmetadata and GET /api/splices take as their id parameter."),
                New JProperty("security", New JArray(New JObject From {New JProperty("bearer", New JArray())})),
                New JProperty("parameters", New JArray(New JObject From {
                    New JProperty("name", "id"), New JProperty("in", "query"),
                    New JProperty("schema", New JObject From {New JProperty("type", "integer")}),
                    New JProperty("description", "Optional packager id filter")
                })),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Packager JSON")})
                })
            })
        }

        ' The longest description, joined with & and vbLf so that blank lines separate markdown
        ' paragraphs when rendered; lines starting with "- " become list items. The text stresses
        ' that CUE values are milliseconds. At the 90 kHz clock used for SCTE-35 durations,
        ' value=10 gives 10 × 90 = 900 ticks, while value=10000 gives 900000 ticks, which is ten
        ' seconds. The schema requires id, key and value but gives key and value only example
        ' strings, so the SPLICE grammar is documented in prose alone.
        paths("/api/setmetadata") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("SCTE-35")),
                New JProperty("summary", "Set a metadata key on a packager — the ad-marker and SCTE-35 control surface"),
                New JProperty("description",
                    "Form-encoded id + key + value. The keys that drive ad markers on an HLS packager:" & vbLf & vbLf &
                    "**CUE** — start or stop a break now." & vbLf &
                    "- `value=<milliseconds>` starts a break of that length; the cue-out lands on the next segment and the cue-in closes it automatically. **Milliseconds, not seconds** — the value goes to `MarkSegmentsForPeriod(int periodMs)`, so `value=10` is a ten *millisecond* break (`break_duration` 900 ticks, and an `#EXTINF` shorter than one AAC frame). Ten seconds is `value=10000`." & vbLf &
                    "- `value=TRUE` starts an open-ended break, `value=0` closes the break on air." & vbLf & vbLf &
                    "**SPLICE** — book, update or drop a break at a point in the future. Value is a semicolon-separated NAME=VALUE list (case-insensitive):" & vbLf &
                    "- `ACTION` — OUT (default) books a break, CANCEL drops one, IN closes the break on air." & vbLf &
                    "- `ID` — splice_event_id. Required for OUT and CANCEL. Re-sending the same id with an unchanged time and duration is an idempotent no-op (within spliceUpdateToleranceSec); changing either cancels the message already sent and re-announces under the same id with the revision bumped. An id whose break has already aired is refused for spliceFiredMemorySec, so a repeating test must allocate a fresh id per break." & vbLf &
                    "- `AT` — splice point as ISO-8601 or unix epoch milliseconds. `IN` — splice point as milliseconds from now (use AT when the same booking will be re-sent, so the re-sends are byte-identical)." & vbLf &
                    "- `DURATION` — break length in milliseconds. `ANNOUNCE` — signal this many milliseconds before the splice point; 0 or omitted signals on the next segment, giving downstream the most notice." & vbLf &
                    "- `AVAIL` — avail_num. `PROGRAM` — unique_program_id." & vbLf & vbLf &
                    "An announced-but-not-yet-started break goes out as an EXT-X-DATERANGE carrying a splice_insert with a future PTS; the cue-out fires on the segment boundary nearest the splice point (within half a segment) and carries the same splice_event_id. Confirm what happened with GET /api/splices." & vbLf & vbLf &
                    "Examples: `key=SPLICE&value=ACTION=OUT;ID=930371;AT=2026-08-14T07:19:37Z;DURATION=60000`, `key=SPLICE&value=ACTION=CANCEL;ID=930371`, `key=CUE&value=30000` (a 30 second break)."),
                New JProperty("security", New JArray(New JObject From {New JProperty("bearer", New JArray())})),
                New JProperty("requestBody", New JObject From {
                    New JProperty("required", True),
                    New JProperty("content", New JObject From {
                        New JProperty("application/x-www-form-urlencoded", New JObject From {
                            New JProperty("schema", New JObject From {
                                New JProperty("type", "object"),
                                New JProperty("required", New JArray("id", "key", "value")),
                                New JProperty("properties", New JObject From {
                                    New JProperty("id", New JObject From {
                                        New JProperty("type", "integer"),
                                        New JProperty("description", "Packager id from /api/packagers")
                                    }),
                                    New JProperty("key", New JObject From {
                                        New JProperty("type", "string"),
                                        New JProperty("example", "SPLICE")
                                    }),
                                    New JProperty("value", New JObject From {
                                        New JProperty("type", "string"),
                                        New JProperty("example", "ACTION=OUT;ID=930371;IN=25000;DURATION=10000")
                                    })
                                })
                            })
                        })
                    })
                }),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Metadata set")}),
                    New JProperty("400", New JObject From {New JProperty("description", "Missing id, key or value")}),
                    New JProperty("401", New JObject From {New JProperty("description", "Bearer token missing, expired or lacks Write")})
                })
            })
        }

        ' Form-encoded id and boolean enabled, both required. This operation documents a 400 for
        ' an unknown packager, alongside the 200 for a successful control update.
        paths("/api/packagercontrol") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("SCTE-35")),
                New JProperty("summary", "Start or stop a packager"),
                New JProperty("security", New JArray(New JObject From {New JProperty("bearer", New JArray())})),
                New JProperty("requestBody", New JObject From {
                    New JProperty("required", True),
                    New JProperty("content", New JObject From {
                        New JProperty("application/x-www-form-urlencoded", New JObject From {
                            New JProperty("schema", New JObject From {
                                New JProperty("type", "object"),
                                New JProperty("required", New JArray("id", "enabled")),
                                New JProperty("properties", New JObject From {
                                    New JProperty("id", New JObject From {New JProperty("type", "integer")}),
                                    New JProperty("enabled", New JObject From {New JProperty("type", "boolean")})
                                })
                            })
                        })
                    })
                }),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Packager control update")}),
                    New JProperty("400", New JObject From {New JProperty("description", "Packager not found")})
                })
            })
        }

        ' The only operation with two parameters, both optional integer query values. history
        ' carries a schema default of 50; a default documents the value the server assumes, and
        ' tooling does not send it. Per the description, 0 leaves out the marker rows. Responses
        ' separate success, a token lacking Read, and an unknown packager id. The per-packager
        ' fields such as pending[] and markers[] are described in prose only, with no response
        ' schema, so generated clients receive untyped JSON.
        paths("/api/splices") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("SCTE-35")),
                New JProperty("summary", "SCTE-35 state read-back: pending bookings and the marker timeline"),
                New JProperty("description",
                    "What a caller cannot infer from its own requests: which breaks are still booked, and what the packager has actually signalled." & vbLf & vbLf &
                    "Per packager: `segmentDurationSec` (the quantisation a cue-out is subject to), `spliceUpdateToleranceSec`, `spliceFiredMemorySec`, `breakOnAir` (a booking that comes due while a break is running is dropped), `pending[]` (eventId, startUtc, durationSec, secondsUntil, announced/announcedUtc, revision) and `markers[]` — the durable journal behind the encoder's Cues button, one row per SPLICE-SCHEDULED / SPLICE-UPDATED / SPLICE-CANCELLED / CUE-OUT / CUE-IN, with the sealed SCTE-35 payload on the cue-out." & vbLf & vbLf &
                    "Comparing a CUE-OUT marker's `utc` against the `spliceUtc` it was booked for is how you measure whether a break fired at the moment it was signalled for."),
                New JProperty("security", New JArray(New JObject From {New JProperty("bearer", New JArray())})),
                New JProperty("parameters", New JArray(
                    New JObject From {
                        New JProperty("name", "id"), New JProperty("in", "query"),
                        New JProperty("schema", New JObject From {New JProperty("type", "integer")}),
                        New JProperty("description", "Optional packager id filter; omit for every packager")
                    },
                    New JObject From {
                        New JProperty("name", "history"), New JProperty("in", "query"),
                        New JProperty("schema", New JObject From {New JProperty("type", "integer"), New JProperty("default", 50)}),
                        New JProperty("description", "Most recent marker rows to return. 0 omits them")
                    }
                )),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Splice state JSON")}),
                    New JProperty("401", New JObject From {New JProperty("description", "Bearer token missing, expired or lacks Read")}),
                    New JProperty("404", New JObject From {New JProperty("description", "Packager id not found")})
                })
            })
        }

        ' ── RTMP ───────────────────────────────────────────────────────────
        paths("/updatertmpencoderinstance") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("RTMP")),
                New JProperty("summary", "Configure an RTMP encoder (profile/bitrate)"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "Updated")})})
            })
        }
        ' The RTMP section opens with /updatertmpencoderinstance for profile and bitrate. This
        ' route covers the destination URL and stream key. All three RTMP routes are
        ' session-protected POSTs with no body schema.
        paths("/updatertmpoutputinstance") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("RTMP")),
                New JProperty("summary", "Configure an RTMP output destination (rtmp URL/stream key)"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "Updated")})})
            })
        }
        ' Mirrors /deleteicecastinstance further down. Neither documents which identifier the
        ' request carries.
        paths("/deletertmpinstance") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("RTMP")),
                New JProperty("summary", "Delete an RTMP packager"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "Deleted")})})
            })
        }

        ' ── Icecast ────────────────────────────────────────────────────────
        paths("/updateicecastencoderinstance") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("Icecast")),
                New JProperty("summary", "Configure an Icecast encoder"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "Updated")})})
            })
        }
        ' The Icecast section repeats the RTMP pattern: /updateicecastencoderinstance above, this
        ' mount configuration route, then a delete route.
        paths("/updateicecastoutputinstance") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("Icecast")),
                New JProperty("summary", "Configure an Icecast output mount"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "Updated")})})
            })
        }
        ' Same minimal shape as the other delete routes, with the Icecast tag and a single 200.
        paths("/deleteicecastinstance") = New JObject From {
            New JProperty("post", New JObject From {
                New JProperty("tags", New JArray("Icecast")),
                New JProperty("summary", "Delete an Icecast packager"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {New JProperty("200", New JObject From {New JProperty("description", "Deleted")})})
            })
        }

        ' ── Diagnostics ────────────────────────────────────────────────────
        paths("/debug/encoder") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("Diagnostics")),
                New JProperty("summary", "Encoder pipeline diagnostics"),
                New JProperty("description", "Returns audio mode, device handles, pipeline component state, live meters, lifetime counters (waveInBytes / asioTimerBytes / hlsBufferBytesAdded), HLS encoder+output summary and RTMP/Icecast packager state. Compare counter values over time to verify data is flowing through each stage."),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("parameters", New JArray(New JObject From {
                    New JProperty("name", "id"), New JProperty("in", "query"),
                    New JProperty("schema", New JObject From {New JProperty("type", "string")}),
                    New JProperty("description", "Optional EncoderUnitGuid filter")
                })),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Diagnostic JSON")})
                })
            })
        }
        ' The Diagnostics section opens with /debug/encoder. Its optional id is a string
        ' EncoderUnitGuid, not the integer playerid that /encoders takes. Its description suggests
        ' sampling the lifetime byte counters over time, because a counter that stops rising marks
        ' the stage where data stops flowing. This route takes no cache parameter, in contrast
        ' with /audio/devices.
        paths("/debug/audio") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("Diagnostics")),
                New JProperty("summary", "System-wide audio device enumeration (WaveIn, WaveOut, WASAPI, ASIO)"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "Device JSON")})
                })
            })
        }
        ' OpenAPI treats every path string as distinct, so /debug does not cover /debug/encoder or
        ' /debug/audio. Its 200 description says the response is delivered as a download.
        paths("/debug") = New JObject From {
            New JProperty("get", New JObject From {
                New JProperty("tags", New JArray("Diagnostics")),
                New JProperty("summary", "Full settings dump (admin)"),
                New JProperty("security", New JArray(New JObject From {New JProperty("session", New JArray())})),
                New JProperty("responses", New JObject From {
                    New JProperty("200", New JObject From {New JProperty("description", "JSON download")})
                })
            })
        }

        ' Attached after every route has been assigned, just before serialization on the next
        ' line, so any new route belongs above this point.
        spec("paths") = paths
        ' Formatting.Indented writes line breaks and nested indentation. The vbLf characters
        ' inside descriptions are escaped as \n, so the text stays valid JSON and renderers
        ' restore the line breaks.
        Return spec.ToString(Formatting.Indented)
    End Function

End Class
