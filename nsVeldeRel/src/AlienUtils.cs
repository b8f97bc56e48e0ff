using System;
using System.Collections;
using System.Diagnostics;
using Microsoft.Win32;

namespace nsVeldeRel
{
	/// <summary>
	/// Utilities used by other VeldeRel classes.
	/// </summary>
	public class AlienUtils
	{
		/// <summary>
		/// Parses a tag list (text or XML) as returned by the R1 or R2 command 
		/// and builds an array of TagInfo structures containing tag data.
		/// </summary>
		/// <param name="sData">The string containing the tag inventory results.</param>
		/// <paraam name="aTagList">An array of TagInfo objects containing the results.</param>
		/// <returns>Number of tags parsed</returns>
		public static int ParseTagList(string sData, out TagInfo[] aTagList)
		{
			// The out parameter is cleared first so a caller never sees a stale array, even when
			// null or blank input returns 0.
			aTagList = null;																	// either way, nullify tag list
			if(sData == null)
				return 0;
			if(sData.Trim().Length == 0)
				return 0;
			// Only a leading '<' selects XML. Leading whitespace before '<' sends the data to the
			// text parser instead.
			if(sData.StartsWith("<"))															// XML tag list
				return ParseXMLTagList(sData, out aTagList);
			return ParseTextTagList(sData, out aTagList);										// text tag list
		}

		/// <summary>
		/// Parses a text tag list as returned by the reader on the R1 or R2 command 
		/// and returns an array of TagInfo structures containing tag data.
		/// </summary>
		/// <param name="sData">The string containing the tag inventory results.</param>
		/// <paraam name="aTagList">An array of TagInfo objects containing the results.</param>
		/// <returns>Number of tags parsed</returns>
		public static int ParseTextTagList(string sData, out TagInfo[] aTagList)
		{
			#region Local Class to Convert Strings to Switchable INTs
			// The key-to-case table is built on first use and cached in a static field. Every
			// later call reuses the same map.
			if ( GlobalHashTable.s_htTextTagMap == null )
			{
				// The numbers stored here are the case labels in the switch below. Changing one
				// means changing its case too.
				Hashtable htMap = new Hashtable( 22, .5f );
				htMap.Add( "Tag", 0 );												// 0 = TagID (format "Tag:")
				htMap.Add( "Disc", 1 );												// 1 = DiscoveryTime (format "Disc:")
				htMap.Add( "Last", 2 );												// 2 = LastSeenTime (format "Last:")
				htMap.Add( "Count", 3 );											// 3 = ReadCount (format "Count:")
				htMap.Add( "Ant", 4 );												// 4 = Antenna (format "Ant:")
				htMap.Add( "CRC", 5 );												// 5 = TagCRC (format "CRC:")
				htMap.Add( "RxAnt", 6 );											// 6 = RxAntenna (format "RxAnt:")
				htMap.Add( "TxAnt", 7 );											// 7 = TxAntenna (format "TxAnt:")
				htMap.Add( "Proto", 8 );											// 8 = Protocol (format "Proto:")
				htMap.Add( "TagData", 9 );											// 9 = TagData (format "TagData:")
				GlobalHashTable.s_htTextTagMap = htMap;
			}
			#endregion

			string[] tagParts = null;																// array to store the parsed data from the input string
			int iPos = -1;																		// string position
			int iTagCount = 0;																	// number of tags found in data
			int iParseCount = 0;																// parse count (separate from tag count)

			aTagList = null;
			if(sData == null)
				return 0;
			
			// Reader or library status replies such as "Busy" or "Not Connected!" return 0 with a
			// null list. The check matches anywhere in the data, so a value containing one of
			// these words also rejects the whole reply.
			if(sData.IndexOf("Busy") != -1 || sData.IndexOf("Not Connected!") != -1 || sData.IndexOf("Library Error") != -1 || sData == "")
				return 0;

			// Each CRLF becomes one NUL so a single-character split yields one entry per row. A
			// lone LF or CR is not a row break, and that row stays joined to the next.
			string sNormalized = sData.Replace("\r\n", "\0");									// normalize data to null delimited rows

			string[] linedata = sNormalized.Split(Convert.ToChar(0));							// get array of "tag lines"
			// This first pass only counts rows starting with "Tag" so the array can be sized
			// exactly. The second pass must use the same StartsWith test, or iParseCount would run
			// past the array.
			foreach(string temp in linedata)
				if(temp.StartsWith("Tag"))														// need to see how many tags we have in total
					iTagCount++;
			aTagList = new TagInfo[iTagCount];													// create a new array of TagInfo structures

			int iSize = linedata.Length;														// length of array
			for(int iRow = 0; iRow < iSize; iRow++)												// for each row in the list
			{
				if(linedata[iRow].Length > 0)													// if row has content
				{
					// "Tag" also prefixes "TagData", so a row that begins with "TagData:" is
					// counted and parsed as a tag too.
					if(linedata[iRow].StartsWith("Tag"))										// and the row is a tag data line... (Tag:<>,Disc:<>,Last:<>,Count:<>,Ant:<>)
					{
						aTagList[iParseCount] = new TagInfo();									// create a new TagInfo
						tagParts = linedata[iRow].Split(',');										// split the line at commas

						foreach(string j in tagParts)												//  ... "tag parts" such as "Tag:", "Disc:", "Last:", etc.
						{
							// A part is split at its first colon, so the value may itself contain
							// colons. For example, "Disc:2008/01/01 10:20:30" gives key "Disc" and
							// value "2008/01/01 10:20:30".
							iPos = j.IndexOf(":");												// find the colon, start storing at +1
							// A colon at position 0 or no colon at all means the part has no key,
							// so it is skipped.
							if(iPos > 0)
							{
								string sTag = j.Substring(0, iPos).Trim();						// "Tag", "Disc", "Last", etc.
								// The key is trimmed but the value is not, so spaces after the
								// colon stay in string fields. int.Parse tolerates leading and
								// trailing whitespace.
								string sVal = j.Substring(iPos+1);								// the value after the ":"
						
								#region Switch on Tag String
								object oIndex = GlobalHashTable.s_htTextTagMap[ sTag ];
								if(oIndex != null)												// unknown parts are skipped
								switch( (int)oIndex )
								{
									case	0:	// Tag
										aTagList[iParseCount].TagID = sVal;
										break;
					
									case	1:	// Disc:
										aTagList[iParseCount].DiscoveryTime = sVal;
										break;

									case	2:	// Last:
										aTagList[iParseCount].LastSeenTime = sVal;
										break;

									case	3:	// Count:
										// int.Parse throws FormatException on non-numeric text and
										// OverflowException past int range. Nothing here catches
										// it, so one bad count aborts the whole list.
										aTagList[iParseCount].ReadCount = int.Parse(sVal);
										break;

									case	4:	// Ant:
										aTagList[iParseCount].Antenna = int.Parse(sVal);
										break;

									case	5:	// CRC:
										aTagList[iParseCount].TagCRC = sVal;		// CRC:
										break;

									case	6:
										aTagList[iParseCount].RxAntenna = int.Parse(sVal);
										break;

									case	7:
										aTagList[iParseCount].TxAntenna = int.Parse(sVal);
										break;

									case	8:
										// The cast does not check that the number is a defined
										// RFIDProtocol member. Any integer is stored as it is.
										aTagList[iParseCount].Protocol = (RFIDProtocol) ( int.Parse(sVal) );
										break;

									case	9:
										aTagList[iParseCount].TagData = sVal;		// TagData:
										break;

								} // end switch
								#endregion

							} // end if (iPos > 0)
						} // end foreach(string j in tagParts)
						// Every "Tag" row yields one entry, even if none of its parts matched a
						// known key. The return value therefore equals the first-pass count.
						iParseCount++;											// we have found another tag
					}
				}
			} // end for(int i = 0; i < linedata.Length; i++)
			return iParseCount;
		} // end ParseTextTagListData

		/// <summary>
		/// Parses an XML tag list as returned by the reader on the R1 or R2 command 
		/// and returns an array of TagInfo structures containing tag data.
		/// </summary>
		/// <param name="sData">The String containing the XML data from the reader.</param>
		/// <paraam name="aTagList">An array of TagInfo objects containing the results.</param>
		/// <returns>Number of tags parsed</returns>
		public static int ParseXMLTagList(string sData, out TagInfo[] aTagList)
		{
			#region Local Class to Convert Strings to Switchable INTs
			// This is a separate cache from the text map because the XML element names differ from
			// the text keys. For example, "Antenna" here corresponds to "Ant" there.
			if ( GlobalHashTable.s_htXMLTagMap == null )
			{
				Hashtable htMap = new Hashtable( 20, .5f );
				htMap.Add( "TagID", 0 );
				htMap.Add( "DiscoveryTime", 1 );
				htMap.Add( "LastSeenTime", 2 );
				htMap.Add( "Antenna", 3 );
				htMap.Add( "ReadCount", 4 );
				htMap.Add( "RxAntenna", 5 );
				htMap.Add( "TxAntenna", 6 );
				htMap.Add( "Protocol", 7 );
				htMap.Add( "TagData", 8 );
				GlobalHashTable.s_htXMLTagMap = htMap;
			}
			#endregion

			aTagList = null;
			if(sData == null)
				return 0;
			try
			{
				ArrayList oTags = new ArrayList();																// ArrayList of RFID objects

				// create XML document
				TagInfo oTI = null;
				if(sData == null)
					return 0;
				
				System.Xml.XmlDocument xmldoc = new System.Xml.XmlDocument( );
				// With no resolver, external DTDs and entities are not fetched while loading the
				// reader's XML.
				xmldoc.XmlResolver = null;
				xmldoc.PreserveWhitespace = false;
				// LoadXml throws XmlException on malformed data. The catch below rewraps it as a
				// plain Exception carrying only the message.
				xmldoc.LoadXml(sData);
				System.Xml.XmlNode node = xmldoc.DocumentElement;

				if(node.HasChildNodes)															// if there are tags in the tag list
				{
					System.Xml.XmlNode cNode = node.FirstChild;
					oTI = null;
					// Every element child of the root that has children of its own is taken as one
					// tag, whatever its name.
					for(; cNode != null; cNode = cNode.NextSibling )							// each enclosed tag...
					{
						if(cNode.NodeType == System.Xml.XmlNodeType.Element &&
							cNode.HasChildNodes)
						{
							System.Xml.XmlNode child = cNode.FirstChild;
							oTI = new TagInfo();
							while(child != null)
							{
								if( child.NodeType == System.Xml.XmlNodeType.Element )
								{
									string key = child.Name;
									System.Xml.XmlNode node1 = child.FirstChild;
									// An empty element such as <TagData/> has no first child and
									// leaves that field at its default.
									if(node1 != null && node1.NodeType == System.Xml.XmlNodeType.Text)
									{
										string val = node1.Value;

										object oIndex = GlobalHashTable.s_htXMLTagMap[ key ];
										// An empty value leaves that field at its default rather
										// than storing "".
										if(val != "" && oIndex != null)							// skip empty values and unknown keys
										switch( (int)oIndex )
										{
											case 0: // TagID
												oTI.TagID = val;
												break;

											case 1: // DiscoveryTime
												oTI.DiscoveryTime = val;
												break;

											case 2: // LastSeenTime
												oTI.LastSeenTime = val;
												break;
											
											case 3: // Antenna
												oTI.Antenna = int.Parse(val);
												break;

											case 4: // ReadCount
												oTI.ReadCount = int.Parse(val);
												break;

											case 5: // RxAntenna
												oTI.RxAntenna = int.Parse(val);
												break;

											case 6: // TxAntenna
												oTI.TxAntenna = int.Parse(val);
												break;

											case 7: // Protocol
												oTI.Protocol = (RFIDProtocol) int.Parse(val);
												break;

											case 8: // TagData
												oTI.TagData = val;
												break;
										}
									}
								}
								child = child.NextSibling;
							} // end while(child != null)
							oTags.Add(oTI);											 // add the new TagInfo object to the arraylist
							oTI = null;
						} // end if(cNode.NodeType == XMLNode.ELEMENT_NODE && cNode.hasChildNodes)
					} //end	for (cNode = node.firstChild; cNode != null; cNode = cNode.nextSibling)
					if(oTags != null)
					{
						// ToArray with a type builds a typed TagInfo[] from the ArrayList. An
						// empty list gives a zero-length array, not null.
						aTagList = (TagInfo[]) (oTags.ToArray( typeof(TagInfo) ));						// arraylist into array of TagInfo structures
						return oTags.Count;																// return success
					}
					aTagList = null;
					return 0;																			// error, unable to parse tags
				} // end if(node.hasChildNodes())
				// A root with no children returns 0 and leaves aTagList null.
				return 0;																				// no tags in list
			} // end try
			catch(Exception e)
			{
				// Only the message of the inner exception is kept. Its type and stack trace are
				// not passed on.
				throw new Exception("Exception in AlienUtils.ParseXMLTagList: " + e.Message);
			}
		}

		/// <summary>
		/// Examines a notification from the Alien XML Server and builds a NotifyInfo class instance. This class contains information about the notifcation itself,
		/// such as time of notification, system that issued notification and so on. The class also contains a TagInfo array containing any tag data sent with the
		/// notification.
		/// </summary>
		/// <param name="sNotification">Can be either Text or XML</param>
		/// <param name="oNotifyInfo">Out parameter containing notification information.</param>
		/// <returns>Returns the number of tags in the TagInfo (returned in <paramref name="oNotifyInfo"/>) array if successful or 0 if failure</returns>
		public static int ParseNotification(string sNotification, out NotifyInfo oNotifyInfo)
		{
			oNotifyInfo = null;
			// XML is detected by the root element prefix anywhere in the string. Any text before
			// it, such as a header line, is cut off before loading, and so is the NUL that ends
			// each message.
			int xmlStartPos = sNotification.IndexOf("<VeldeRel-");
			if(xmlStartPos >= 0)
				return ParseXMLNotification(sNotification.Substring(xmlStartPos).TrimEnd('\0'), out oNotifyInfo);
			return ParseTextNotification(sNotification, out oNotifyInfo);
		}

		/// <summary>
		/// This reads "#Key: value" header rows into NotifyInfo, then hands the whole text to
		/// ParseTextTagList for the tag rows.
		/// </summary>
		public static int ParseTextNotification(string sNotification, out NotifyInfo oNotifyInfo)
		{
			#region Local Class to Convert Strings to Switchable INTs
			if ( GlobalHashTable.s_htTextNotifyMap == null )
			{
				Hashtable htMap = new Hashtable( 20, .5f );
				htMap.Add( "ReaderName", 0 );
				htMap.Add( "ReaderType", 1 );
				htMap.Add( "IPAddress", 2 );
				htMap.Add( "CommandPort", 3 );
				htMap.Add( "Time", 4 );
				htMap.Add( "Reason", 5 );
				htMap.Add( "StartTriggerLines", 6 );
				htMap.Add( "StopTriggerLines", 7 );
				htMap.Add( "MACAddress", 8 );
				GlobalHashTable.s_htTextNotifyMap = htMap;
			}
			#endregion

			#region Initialize
			oNotifyInfo = null;
			if(sNotification == null)
				return 0;
			int lines = 0;																		// total lines
			int tagCount = 0;
			System.Text.StringBuilder oResponse = new System.Text.StringBuilder(sNotification);	// replace to use a null delimiter (better) for rows
			oResponse.Replace("\r\n", "\0");
			string[] linedata = oResponse.ToString().Split(Convert.ToChar(0));					// get array of "tag lines"
			// GetUpperBound gives the last index, and the loop runs from 1 to below it. So the
			// first row and the final split element are never examined. For example, 5 elements
			// mean rows 1 to 3 are examined.
			lines = linedata.GetUpperBound(0);													// size of array
			oNotifyInfo = new NotifyInfo();														// new notification
			#endregion
			for(int i = 1; i < lines; i++)
			{
				string sLine = linedata[i];
				if(sLine.Length > 0)															// if tag data found
				{
					if(sLine.StartsWith("#"))													// if we found a notification parameter...
					{
						// The separator is colon plus space. This lets values such as times keep
						// their own colons. For example, "#Time: 10:20:30" gives key "Time" and
						// value "10:20:30".
						int pos = sLine.IndexOf(": ");											// look for the colon+space
						// A '#' row without ": " is skipped and not counted as a tag row.
						if(pos < 0)																// if none found we must have a TagList item
							continue;
						// The key starts after the leading '#'.
						string key = sLine.Substring(1, pos - 1);								// otherwise extract the key
						string val = sLine.Substring(pos + 2, sLine.Length - (pos + 2));		// and the value

						#region Switch on Length Key
						object oIndex = GlobalHashTable.s_htTextNotifyMap[ key ];
						if(oIndex == null)														// unknown keys are skipped
							continue;
						switch( (int)oIndex )
						{
							case	0:	// ReaderName
								oNotifyInfo.ReaderName = val;
								break;
			
							case	1:	// ReaderType
								oNotifyInfo.ReaderType = val;
								break;

							case	2:	// IPAddress
								oNotifyInfo.IPAddress = val;
								break;

							case	3:	// CommandPort
								oNotifyInfo.CommandPort = val;
								break;

							case	4:	// Time
								oNotifyInfo.Time = val;
								break;

							case	5:	// Reason
								oNotifyInfo.Reason = val;
								break;

							case	6:	// StartTriggerLines
								oNotifyInfo.StartTriggerLines = val;
								break;

							case	7:	// StopTriggerLines
								oNotifyInfo.StopTriggerLines = val;
								break;

							case	8:	// MACAddress
								oNotifyInfo.MACAddress = val;
								break;
						} // end switch
						#endregion
					}
					else
						tagCount++;
				}
			}

			// if any tags found, check for tag list
			TagInfo[] aTags = null;
			if(tagCount > 0)
			{
				// The full original notification is parsed again. The text tag parser picks out
				// only rows beginning with "Tag", so header rows are ignored there.
				if(ParseTextTagList(sNotification, out aTags) > 0)
				{
					oNotifyInfo.TagList = aTags;				// got a tag list, notification, done
					return aTags.Length;
				}
				// no tags found in list
				oNotifyInfo.TagList = null;
				return 0;
			}
			// With no tag rows, oNotifyInfo is still returned filled with header values, but the
			// return is 0. A 0 result alone does not mean failure.
			return 0;
		}

		/// <summary>
		/// This parses an XML notification. Header elements fill NotifyInfo, and the tag-list
		/// element supplies the TagInfo entries. Malformed XML throws from LoadXml without being
		/// wrapped.
		/// </summary>
		public static int ParseXMLNotification(string sNotification, out NotifyInfo oNotifyInfo)
		{
			#region Local Class to Convert Strings to Switchable INTs
			if ( GlobalHashTable.s_htXMLNotifyMap == null )
			{
				Hashtable htMap = new Hashtable( 22, .5f );
				htMap.Add( "ReaderName", 0 );
				htMap.Add( "ReaderType", 1 );
				htMap.Add( "IPAddress", 2 );
				htMap.Add( "CommandPort", 3 );
				htMap.Add( "Time", 4 );
				htMap.Add( "Reason", 5 );
				htMap.Add( "StartTriggerLines", 6 );
				htMap.Add( "StopTriggerLines", 7 );
				htMap.Add( "MACAddress", 8 );
				htMap.Add( "VeldeRel-Tag-List", 9 );
				GlobalHashTable.s_htXMLNotifyMap = htMap;
			}
			#endregion

			oNotifyInfo = null;

			ArrayList oTags = new ArrayList();									// ArrayList for tag objects

			TagInfo oTI = null;													// current object
			
			System.Xml.XmlDocument xmldoc = new System.Xml.XmlDocument();		// create XML document
			xmldoc.XmlResolver = null;
			xmldoc.PreserveWhitespace = false;
			// With the resolver set to null above, external entities in the notification are not
			// resolved.
			xmldoc.LoadXml(sNotification);
			System.Xml.XmlNode node = xmldoc.DocumentElement;

			if( node.HasChildNodes )										// if structure looks right so far
			{

				oNotifyInfo = new NotifyInfo();
				// Children that are not elements, such as comments, are skipped.
				for(System.Xml.XmlNode n = node.FirstChild; n != null; n = n.NextSibling)
				{
					string sKey = n.Name;									// key we are looking for, e.g. <someKey>someValue</someKey>
					if(n.NodeType == System.Xml.XmlNodeType.Element && n.HasChildNodes)
					{
						System.Xml.XmlNode node2 = n.FirstChild;
						// This takes the value of the first child node. For the tag-list element
						// that child is an element, whose Value is null. Case 9 reads the children
						// directly and does not use it.
						string sVal = node2.Value;

						#region Switch on String Key
						object oIndex = GlobalHashTable.s_htXMLNotifyMap[ sKey ];
						if(oIndex == null)									// unknown keys are skipped
							continue;
						switch( (int)oIndex )
						{
							case	0:	// ReaderName
								oNotifyInfo.ReaderName = sVal;
								// continue and break both end this element's handling here.
								// Execution moves on to the next sibling.
								continue;

							case	1:	// ReaderType
								oNotifyInfo.ReaderType = sVal;
								continue;

							case	2:	// IPAddress
								oNotifyInfo.IPAddress = sVal;
								continue;

							case	3:	// CommandPort
								oNotifyInfo.CommandPort = sVal;
								continue;

							case	4:	// Time
								oNotifyInfo.Time = sVal;
								continue;

							case	5:	// Reason
								oNotifyInfo.Reason = sVal;
								continue;

							case	6:	// StartTriggerLines
								oNotifyInfo.StartTriggerLines = sVal;
								continue;

							case	7:	// StopTriggerLines
								oNotifyInfo.StopTriggerLines = sVal;
								continue;

							case	8:	// MACAddress
								oNotifyInfo.MACAddress = sVal;
								continue;

							case	9:	// TagList
								if(n.HasChildNodes)
								{
									System.Xml.XmlNode n3 = n.FirstChild;
									oTI = null;
									while( n3 != null )			//	each tag...
									{
										if(n3.NodeType == System.Xml.XmlNodeType.Element &&
											n3.HasChildNodes)
										{
											System.Xml.XmlNode child = n3.FirstChild;
											oTI = new TagInfo();
											while(child != null)
											{
												if(child.NodeType == System.Xml.XmlNodeType.Element)
												{
													string key = child.Name;
													System.Xml.XmlNode textNode = child.FirstChild;
													// As in ParseXMLTagList, an empty child element has
													// no first child and is skipped.
													if(textNode != null && textNode.NodeType == System.Xml.XmlNodeType.Text)
													{
														string val = textNode.Value;
														// Here the key strings are matched directly instead
														// of through the cached map. "TagData" has no case,
														// so XML notification tags never carry TagData.
														if(val != "")
														switch(key)
														{
															case "TagID":
																oTI.TagID = val;
																break;
															case "DiscoveryTime":
																oTI.DiscoveryTime = val;
																break;
															case "LastSeenTime":
																oTI.LastSeenTime = val;
																break;
															case "Antenna":
																oTI.Antenna = int.Parse(val);
																break;
															case "ReadCount":
																oTI.ReadCount = int.Parse(val);
																break;
															case "RxAntenna":
																oTI.RxAntenna = int.Parse(val);
																break;
															case "TxAntenna":
																oTI.TxAntenna = int.Parse(val);
																break;
															case "Protocol":
																oTI.Protocol = (RFIDProtocol) int.Parse(val);
																break;
														}
													}
												}
												child = child.NextSibling;
											} // end while(child != null)
											oTags.Add(oTI);							// add the new TagInfo object to the arraylist
											oTI = null;
										} // end if(cNode.NodeType == XMLNode.ELEMENT_NODE)
										n3 = n3.NextSibling;
									} // end while(cNode != null)
								} // end	switch(tag list)
								continue;
						} // end switch
						#endregion
					}
				}
			}

			// A root with no children leaves oNotifyInfo null: there is no notification.
			if(oNotifyInfo == null)
				return 0;
			// oTags is never null here, so a parsed notification always gets an array, possibly of
			// length 0.
			if(oTags != null)
			{
				oNotifyInfo.TagList = (TagInfo[]) (oTags.ToArray(typeof(TagInfo)));		// arraylist into array of RFID structures
				return oTags.Count;														// return success
			}
			oNotifyInfo.TagList = null;
			return 0;																	// no message
		}
		
		
		#region ParseReaderState -- Converts all returned parameter/value pairs into a sortable hash table
		/// <summary>
		/// Parses out data from a <code>KEY=VAL</code> formated string.
		/// </summary>
		/// <param name="sSettings">The string containing <code>KEY=VAL</code> formated data.</param>
		/// <returns>A hash table containing the <code>KEY=VAL</code> collection.</returns>
		public static Hashtable ParseReaderState(string sSettings)
		{
			Hashtable reader_state = new Hashtable();								// will be returned
			// Rows are split on CRLF only, the same as in the tag parsers.
			string sNormalized = sSettings.Replace("\r\n", "\0");					// normalize data to null delimited rows
			string[] aRows = sNormalized.Split(Convert.ToChar(0));					// ... by row
			foreach(string sLine in aRows)
				if(sLine.Length > 0 && !sLine.StartsWith("*") && sLine.IndexOf("Error") == -1)	// ignore remarks and library errors
				{
					// The split is at the first '='. For example, "A=B=C" gives key "A" and value
					// "B=C".
					int i = sLine.IndexOf("=");										// get the "=" sign delimiting key and value
					// Hashtable.Add throws ArgumentException when a key repeats, so two rows with
					// the same key abort the parse.
					if(i >= 0)
						reader_state.Add(sLine.Substring(0, i).Trim(), sLine.Substring(i + 1).Trim());
					else
						reader_state.Add(sLine.Trim(), null);						// and for the table
				}
			return reader_state;
		}
		#endregion

		/// <summary>
		/// Parse an Alien XML heartbeat message.
		/// </summary>
		/// <param name="sHeartbeat">The heartbeat message.</param>
		/// <param name="oRI">The <code>ReaderInfo</code> object for the heartbeat.</param>
		public static void ParseAlienHeartbeat(string sHeartbeat, out ReaderInfo oRI)
		{
			// val is cleared for each element, so an element without text is skipped.
			string key = "";
			string val = "";

			oRI = null;

			System.Xml.XmlDocument xmldoc = new System.Xml.XmlDocument( );	// create XML document
			xmldoc.XmlResolver = null;
			xmldoc.PreserveWhitespace = false;
			xmldoc.LoadXml(sHeartbeat);
			System.Xml.XmlNode node = xmldoc.DocumentElement;

			if(node.HasChildNodes)
			{
				System.Xml.XmlNode cNode = node.FirstChild;
				oRI = new ReaderInfo();
				for(; cNode != null; cNode = cNode.NextSibling )			// get the info
				{
					if(cNode.NodeType == System.Xml.XmlNodeType.Element)
					{
						key = cNode.Name;
						val = "";
						if(cNode.HasChildNodes)
						{
							System.Xml.XmlNode node1 = cNode.FirstChild;
							if(node1.NodeType == System.Xml.XmlNodeType.Text)
							{
								val = node1.Value;
							}
						}
						if(val != "")
						switch( key )
						{
							case "ReaderName":
								oRI.Name = val;
								break;
				
							case "ReaderType":
								oRI.Type = val;
								break;

							case "IPAddress":
								oRI.IPAddress = val;
								break;

							case "CommandPort":
								// CommandPort and HeartbeatTime go through int.Parse, which throws
								// on non-numeric text.
								oRI.TelnetPort = int.Parse(val);
								break;

							case "HeartbeatTime":
								oRI.HeartBeatTime = int.Parse(val);
								break;

							case "MACAddress":
								oRI.MACAddress = val;
								break;
						}
					}
				}
			}
		} // end parseHeartbeat

		/// <summary>
		/// Finds the serial COM interfaces connected to a machine by checking the registry.
		/// </summary>
		/// <returns>An array of strings containing the available serial port names, e.g. "COM1", "COM2".</returns>
		public static string[] GetRegistryComs()
		{
			#region Open Registry Key
			RegistryKey LM = Registry.LocalMachine;
			string keyName = "HARDWARE\\DEVICEMAP\\SERIALCOMM";
			// The key is opened read-only. A null result, when the key is absent, returns null
			// rather than an empty array.
			RegistryKey readKey = LM.OpenSubKey(keyName, false);
			if( readKey == null)
				return null;
			#endregion

			#region Read Key & Values into String Array
			int count = readKey.ValueCount;
			// The array is sized to all values. Each skipped modem entry leaves a null slot at the
			// end, so callers must allow for null names.
			string[] comNames = new string[count];
			string[] names = readKey.GetValueNames( );
			int iCount = 0;
			foreach(string s in names)							// this iterates
			{
				// The match is on the value name, case-insensitive by upper-casing. The port name
				// itself comes from the value data.
				if(s.ToUpper().IndexOf("MODEM") == -1)			// exclude internal modem port, if any
				{
					comNames[iCount] = (string) readKey.GetValue(s);
					iCount++;
				}
			}
			#endregion

			#region Close Subkey
			readKey.Close();
			// Closing the base key too means Registry.LocalMachine is closed here.
			LM.Close();
			#endregion

			return comNames;
		}

		/// <summary>
		/// newsize must be at least orig.Length, or CopyTo throws. Extra bytes are zero.
		/// </summary>
		internal static byte[] redim( byte[] orig, int newsize ) 
		{
			byte[] bNew = new Byte[newsize];
			orig.CopyTo(bNew, 0);
			return bNew;
		}

	} // end AlienUtils class
	#region Hashtable instances
	/// <summary>
	/// These are lazily filled, process-wide caches shared by all parsers. They have no locking, so
	/// two first calls on different threads may each build a map. Either way the contents are the
	/// same.
	/// </summary>
	internal class GlobalHashTable
	{
		internal static Hashtable s_htTextTagMap;
		internal static Hashtable s_htXMLTagMap;
		internal static Hashtable s_htTextNotifyMap;
		internal static Hashtable s_htXMLNotifyMap;
	}
	#endregion
} // end nsVeldeRel
